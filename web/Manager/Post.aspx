<%@ Page AutoEventWireup="false" Inherits="Manager_Post" %>
