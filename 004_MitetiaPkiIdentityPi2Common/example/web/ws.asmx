<%@ WebService Class="Mitetia.Pki.Identity.Pi2.Common.CWsSrvAsmx" Language="C#" %>
