<%@ Page AutoEventWireup="false" Inherits="HitCounterPage" %>
