<%@ WebService Language="C#" Class="TestMaster.ServiceOperations" %>
