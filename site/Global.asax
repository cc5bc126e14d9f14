<%@ Application Inherits="Site.SiteApplication" %>
