' Pairs names split from a comma-separated constant with a list of XSLT values by index, so
' XSLTHouseKeeper must run before XSLTGetIt, which matches names case-insensitively.
Partial Module XSLTs

	Public Function XSLTHouseKeeper(Optional ByRef pOutReason As String = "") As Boolean
		pOutReason = ""
		XSLTNamesAR = Split(XSLTNamesCon, ",")
		l = New List(Of String)
		' Each entry's position must match its name's position in XSLTNamesAR.
		l.Add(ShopifyXSLT)
		l.Add(BigCommerceXSLTCon)
		l.Add(BigCommerceAPIXSLTCon)
		l.Add(FreshBooksAPIXSLTCon)
		l.Add(eMonshoXSLTCon)
		l.Add(eMonshoXSLTCon)
		l.Add(eMonshoXSLTCon)
		l.Add(CoreCommerceXSLTCon)

		Return True
	End Function

	Public Function XSLTGetIt(ByVal pXSLTName As String) As String
		Dim i As Int16
		Dim lbuf As String = pXSLTName.ToUpper

		For i = 0 To UBound(XSLTNamesAR)
			If lbuf = XSLTNamesAR(i).ToUpper Then
				Return l.Item(i)
			End If
		Next

		' An empty string means no name matched.
		Return ""
	End Function

End Module
