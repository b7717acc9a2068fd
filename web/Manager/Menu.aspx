<%@ Page AutoEventWireup="false" Inherits="Manager_Menu" %>
