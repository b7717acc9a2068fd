<%@ Page AutoEventWireup="false" Inherits="Item" %>
