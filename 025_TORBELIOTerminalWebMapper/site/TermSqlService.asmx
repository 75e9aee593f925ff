<%@ WebService Language="C#" Class="TORBELIO.Terminal.WebMapper.TermSqlService" %>
