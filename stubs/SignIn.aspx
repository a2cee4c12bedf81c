<%-- Stand-in for the hospital system's sign-in: puts the UserCode and HoCode it is sent into the session. --%>
<%@ Page Language="C#" AutoEventWireup="false" Inherits="Stubs_SignIn" %>
