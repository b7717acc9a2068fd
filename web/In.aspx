<%@ Page AutoEventWireup="false" Inherits="InPage" %>
