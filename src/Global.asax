<%@ Application Inherits="NETWebAdmin.Global" %>
