<%@ Page AutoEventWireup="false" Inherits="_Page" %>
