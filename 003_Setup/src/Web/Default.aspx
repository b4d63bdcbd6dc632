<%@ Page Language="C#" %>
<html><body>ElviRa</body></html>
