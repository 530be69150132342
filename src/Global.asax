<%@ Application Inherits="FacAssetMgmt2.Global" Language="C#" %>
