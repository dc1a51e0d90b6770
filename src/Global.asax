<%@ Application Language="C#" Inherits="norraNix.Global" %>
