<%@ Page Inherits="NETWebAdmin._defaultMain" AutoEventWireup="false" %>
