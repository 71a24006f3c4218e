<%@ Application Inherits="Mitetia.Pki.Identity.Pi2.Common.Example.CGlobal" Language="C#" %>
