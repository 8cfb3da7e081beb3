<%@ Page Language="VB" AutoEventWireup="false" Inherits="Am5Web.getFromCard" %>
