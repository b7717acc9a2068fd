<%@ Page AutoEventWireup="false" Inherits="Manager_index" %>
