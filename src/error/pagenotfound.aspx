<%@ Page %>
<html><body><h1>Page not found</h1></body></html>
