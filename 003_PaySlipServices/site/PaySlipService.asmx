<%@ WebService Language="C#" Class="PaySlipServices.PaySlipService" %>
