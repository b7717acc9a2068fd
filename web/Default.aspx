<%@ Page AutoEventWireup="false" Inherits="_Default" %>
