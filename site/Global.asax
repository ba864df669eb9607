<%@ Application Inherits="GlobalApplication" %>
