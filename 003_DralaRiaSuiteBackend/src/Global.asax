<%@ Application Inherits="RnDSuiteBackend.WebApiApplication" %>
