<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebLink.Seed.Seed" %>
