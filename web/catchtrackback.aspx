<%@ Page Language="C#" Inherits="BravibexCatchTrackback" AutoEventWireup="false" %>
