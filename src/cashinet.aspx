<%@ Page Language="C#" AutoEventWireup="false" Inherits="CashInet._cashinet" %>
