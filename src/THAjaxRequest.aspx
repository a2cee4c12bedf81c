<%@ Page Language="C#" AutoEventWireup="false" Inherits="Theatre_THAjaxRequest" %>
