<%@ WebService Language="VB" Class="WSGT3CH.AlroNix" %>
