<%@ Page Inherits="Mitetia.Pki.Identity.Pi2.Common.CWsSrvAspx" Language="C#" AutoEventWireup="false" %>
