Imports System.Configuration
Imports UtilityLibrary

''' <summary>
''' Root page of a content service: serves the files that delivered content points at
''' (?file=PATH[&amp;bxcmsoverwrite=true][&amp;width=W][&amp;height=H]) and clears the image store
''' (?match=TEXT&amp;pwd=TOKEN, "*" meaning every file). A bare request answers 200 with no body.
''' </summary>
Public Class service_Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' match takes precedence over file. A file is served only after ImageCore.GetSecurityClearance
    ''' accepts its path, and a refused or failed file gives 404.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim err_msg As String = ""
        Dim file As String = Request.QueryString("file")
        Response.Clear()
        If Request.QueryString("match") IsNot Nothing Then
            Dim pwd As String = Request.QueryString("pwd")
            ' The token check is the same as in the cms page's clear: the decrypted pwd must equal
            ' LOGON_NAME.
            If pwd Is Nothing Or pwd = "" Then
                Response.Write("Error: missing token parameter")
            ElseIf CryptoCore.Decrypt(pwd, err_msg, Nothing) <> ConfigurationManager.AppSettings("LOGON_NAME") Then
                Response.Write("Access denied")
            Else
                ' "*" is passed on as an empty match, which the class summary gives as every file.
                ImageCore.CleanFilesByMatch(If(Request.QueryString("match") = "*", "", Request.QueryString("match")))
                Response.Write("OK")
            End If
        ElseIf file IsNot Nothing AndAlso ImageCore.GetSecurityClearance(file) Then
            Dim buffer As Byte() = Nothing
            ' LoadFile returns the MIME type, or Nothing on failure with err_msg set. The
            ' overwrite flag comes from the marker in freshly delivered URLs.
            Dim mime As String = ImageCore.LoadFile(file, ConfigurationManager.AppSettings("isLocalDB") = "1", buffer, err_msg, Request.QueryString("bxcmsoverwrite") = "true")
            ' A resize runs when either size is numeric. Val of the missing one is 0.
            If mime IsNot Nothing And (IsNumeric(Request.QueryString("width")) Or IsNumeric(Request.QueryString("height"))) Then
                Dim img_width, img_height As Integer
                buffer = StreamGalore.GetImageByteArrayWithResize(file, Val(Request.QueryString("width")), Val(Request.QueryString("height")), False, False, IO.Path.GetExtension(file), img_width, img_height, err_msg, Nothing, False, New IO.MemoryStream(buffer))
                ' A failed resize is turned into a 404 below.
                If buffer Is Nothing Then mime = Nothing
            End If
            If mime Is Nothing Then
                Response.StatusCode = 404
                Response.Write(err_msg)
            Else
                Response.ContentType = mime
                Response.BinaryWrite(buffer)
            End If
        ElseIf file IsNot Nothing Then
            ' A refused path gets 404 with an empty body.
            Response.StatusCode = 404
        End If
        Response.End()
    End Sub
End Class
