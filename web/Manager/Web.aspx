<%@ Page AutoEventWireup="false" Inherits="Manager_Web" %>
