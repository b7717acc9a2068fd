<%@ Page AutoEventWireup="false" Inherits="Manager_System" %>
