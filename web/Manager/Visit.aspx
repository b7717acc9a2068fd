<%@ Page AutoEventWireup="false" Inherits="Manager_Visit" %>
