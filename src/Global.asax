<%@ Application Codebehind="global.asax.vb" Inherits="movie_sample.Global" %>
