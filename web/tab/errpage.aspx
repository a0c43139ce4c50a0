<%@ Page Language="C#" %>
<%-- The page a tablet page hands a request to whose ClientID names no open session (075 DialogPage),
     as ie50/System/Login/SysReLoginBackground.aspx for the other pages: the session is over, the
     login opens a new one. --%>
<html><body>
<p id="Message">Ihre Sitzung ist abgelaufen. Bitte melden Sie sich neu an.</p>
<a href="<%= Application["WebPageRoot"] %>/Login.aspx">Anmelden</a>
</body></html>
