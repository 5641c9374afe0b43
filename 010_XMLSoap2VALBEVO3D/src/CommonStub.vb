''' <summary>
''' Names that XMLSoap2VALBEVO3D.vb uses and that neither it nor module XMLSoap2TDTNP (009)
''' declares. The types follow from their use there.
''' </summary>
Module CommonStub
    Public B As Boolean
    Public V As System.Xml.XmlNodeType
    Public L, L1 As Int32
    Public Encoding As System.Text.Encoding
    ''' <summary>
    ''' Each order's extra-tag values, tab-separated, keyed by its OrderID.
    ''' </summary>
    Public ExtraTagCol As New Collection
    Public ExtraTagPrefix As String = ""
    Public ExtrTagTemplateStr As String = ""
    Public PrevName As String = ""
    Public PrevNodeType As Int32
    Public InCDATABol As Boolean = False

    Sub CollectionClear(ByRef pCol As Object)
        Dim I As Integer
        Ern = 0 '  Local error notice
        On Error GoTo ErrorGoTo1
        If pCol Is Nothing Then
            I = I
        Else
            For I = 0 To pCol.count - 1
                If Ern <> 0 Then Exit For
                pCol.Remove(1) '  always remove the 1st one as each time they are removed then the next one becomes the 1st one 
                If Ern <> 0 Then Exit For

            Next
        End If
        On Error GoTo 0
        pCol = New Collection
        Exit Sub
ErrorGoTo1:
        Ern = Err.Number : Erd = Err.Description
        Resume Next
    End Sub
End Module
