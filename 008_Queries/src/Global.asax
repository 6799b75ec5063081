<%@ Application Inherits="Queries.Global" %>
