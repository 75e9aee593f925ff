<%@ WebService Language="C#" Class="TORBELIO.Terminal.WebMapper.APIService" %>
