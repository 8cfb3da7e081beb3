<%@ Application Inherits="Am5Web.Global_asax" Language="VB" %>
