<%@ WebService Language="C#" Class="PelnoLiaSvc" %>
