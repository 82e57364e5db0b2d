<%-- Stand-in for the outside password service: see ../Service1.cs. --%>
<%@ WebService Language="C#" Class="ConfPasswordUtility.Service1, PasswordService" %>
