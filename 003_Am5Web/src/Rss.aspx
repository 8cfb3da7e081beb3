<%@ Page Language="VB" AutoEventWireup="false" Inherits="Am5Web.Rss" %>
