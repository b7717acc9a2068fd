<%@ Page AutoEventWireup="false" Inherits="Err" %>
