<%@ WebService Language="C#" CodeBehind="CassiniConfigurationService.cs" Class="CassiniExplorer.CassiniConfigurationService" %>
