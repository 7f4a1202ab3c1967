<%@ Application Language="VB" Inherits="MelviBex.MvcApplication" %>
