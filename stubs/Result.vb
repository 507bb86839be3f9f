' Stands in for the host program's result checks (EarthSoft.EDP.Checks): each code of
' interpreted_qualifiers must be a qualifier in the package's rt_qualifier.
Namespace EarthSoft.EDP.Checks

    Public Class Result
        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            _handler = handler
        End Sub

        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
            Dim qualifiers As DataTable = CType(e.Row.Table.DataSet, EddFormatDefinition).Package?.Tables("rt_qualifier")
            If qualifiers IsNot Nothing AndAlso Not e.Row.IsNull(e.Column) AndAlso
                    e.Row(e.Column).ToString().Split(","c).Any(Function(code) qualifiers.Rows.Find(code.Trim()) Is Nothing) Then
                _handler.AddError(e.Row, e.Column, EddErrors.InvalidQualifier)
            Else
                _handler.RemoveError(e.Row, e.Column, EddErrors.InvalidQualifier)
            End If
        End Sub
    End Class

End Namespace
