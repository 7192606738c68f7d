<%@ Page AutoEventWireup="false" Inherits="service_Default" %>
