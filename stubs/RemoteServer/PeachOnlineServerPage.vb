' Stand-in for the remote server's peachonlineserver.aspx (the company's own machine, reached through GetServerData and
' GetServerDataDX). It answers a POST "f=<name>&..." by calling the same NetObj / PeachOnlineServer members on this
' machine and writing the DX or text reply. Parameters count by position; ^ and ` in values stand for & and <.
Public Class PeachOnlineServerPage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
        Dim body As String = New StreamReader(Request.InputStream, Encoding.ASCII).ReadToEnd()
        Dim p As New List(Of String)
        For Each part As String In body.Split("&"c)
            p.Add(Mid(part, InStr(part, "=") + 1).Replace("^", "&").Replace("`", "<"))
        Next
        While p.Count < 10
            p.Add("")
        End While
        Dim srv As New PeachOnlineServer.PeachOnlineServer
        Dim reply As String
        Select Case LCase(p(0))
            Case "getpbsdatadx"
                Dim ds As DataSet = GetPBSData(p(1), "dt", p(2), p(3), Val(p(4)), fnTrue(p(5)))
                If Mid(ds.DataSetName, 1, 1) = "!" Then
                    reply = ds.DataSetName
                ElseIf fnTrue(p(5)) Then
                    reply = CreateTypedDXFromDataTable(ds.Tables(0))
                Else
                    reply = CreateDXFromDataTable(ds.Tables(0))
                End If
            Case "updatesql"
                reply = UpdateSQL(p(1), p(2), p(3))
            Case "updatepbsdatadx"
                reply = srv.UpdatePbsDataDXObj({p(1), p(2), p(3), p(4), "", False, ""})
            Case "getxdx"
                Dim ds As DataSet = GetXDS(CreateDataSetFromDX(p(1)), p(2), p(3), p(4), p(5))
                reply = If(Mid(ds.DataSetName, 1, 1) = "!", ds.DataSetName, CreateDXFromDataSet(ds))
            Case "getfilelistdx"
                reply = GetFileListDX(p(1), p(2), True)
            Case "updatetransactiondx"
                reply = srv.UpdateTransactionDXobj(p(1), p(2), p(3), p(4))
            Case "refreshpbsdate"
                reply = srv.RefreshPbsDateObj({p(1)})
            Case "updatefiledatadelimited"
                reply = srv.updateFileDataDelimitedOBJ({p(1), p(2), p(3), p(4)})
            Case "getproductmultisearchdx"
                reply = srv.GetProductMultiSearchDXObj(p.Skip(1).Take(12).ToArray)
            Case "getproductdetailsdx"
                reply = srv.GetProductDetailsDXObj(p.Skip(1).ToArray)
            Case "getproductdatadx"
                reply = srv.GetProductDataDXObj(p.Skip(1).ToArray)
            Case "getstktransproductdx"
                reply = srv.GetStktransProductDXObj(p.Skip(1).ToArray)
            Case "getcustomerpricingdx"
                Dim dt As DataTable = GetCustomerPricingDT(CreateDataTableFromDX(p(1)), p(2), p(3), fnTrue(p(4)), fnTrue(p(5)), fnTrue(p(6)), p(7), fnTrue(p(8)), p(9), fnTrue(p(10)))
                reply = If(Mid(dt.TableName, 1, 1) = "!", dt.TableName, CreateDXFromDataTable(dt))
            Case Else
                reply = "!Function Not Found: " & p(0)
        End Select
        Response.ContentType = "text/plain"
        Response.Write(reply)
    End Sub

End Class
