<%@ WebHandler Language="C#" Class="FacAssetMgmt2.ExportFacStatus" %>
