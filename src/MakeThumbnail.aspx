<%@ Page Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.MakeThumbnail" %>
