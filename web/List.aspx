<%@ Page AutoEventWireup="false" Inherits="List" %>
