<%@ Application Language="C#" Inherits="TORBELIO.RDPWeb.RDPInterface.WebGlobalASA" %>
