<%@ Application Language="vb" Inherits="wd04.Global" %>
