<%@ Page AutoEventWireup="false" Inherits="Manager_Action" %>
