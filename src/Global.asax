<%@ Application Language="C#" Inherits="TestMaster.Global_asax" %>
