<%@ Application Language="C#" Inherits="UnicodeMail.Global" %>
