<%@ Application Language="C#" Inherits="CashInet.Global_asax" %>
