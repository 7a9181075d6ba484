<%@ Page Language="vb" AutoEventWireup="false" Codebehind="dl.aspx.vb" Inherits="beginAspnet.dl" %>
