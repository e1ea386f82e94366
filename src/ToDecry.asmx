<%@ WebService Language="VB" Class="ToDecry" %>
