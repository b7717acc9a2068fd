<%@ Page AutoEventWireup="false" Inherits="Manager_admin" %>
