<%@ Page AutoEventWireup="false" Inherits="Out" %>
