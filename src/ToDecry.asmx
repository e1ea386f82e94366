<%@ WebService Language="VB" Class="FixturesService" %>
