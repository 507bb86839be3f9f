' Stands in for the host program (EDP): the base class of a format's custom handler, its error
' object and its error codes. An error is a line of text, the code's message, in the DataRow's
' column error or row error.
Namespace EarthSoft.EDP

    Public Enum EddErrors
        ERR01
        ERR02
        ERR03
        ERR04
        ERR05
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10
        ERR11
        ERR12
        ERR13
        ERR14
        ERR15
        ERR16
        ERR18
        ERR18_Mismatch
        ERR19
        ERR20
        CustomErr50
        CustomErr51
        ParentSampleRequired
        ConditionallyRequired
        InvalidReportingLimit
        WhenAnalysisLocFIELDOrLABRequiredFields
        DatumStartDateDependency
        InvalidExternalUrl
        InvalidQualifier
    End Enum

    Public Class EddError
        Public Enum ErrorStatus
            Enabled
            Disabled
        End Enum

        Private ReadOnly _status As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub SetStatus(ByVal code As EddErrors, ByVal status As ErrorStatus)
            _status(code) = status
        End Sub

        Public Function GetStatus(ByVal code As EddErrors) As ErrorStatus
            Dim status As ErrorStatus = ErrorStatus.Enabled
            _status.TryGetValue(code, status)
            Return status
        End Function
    End Class

    Public Class EddCustomHandler
        Protected _Err As EddError

        Public Overridable Property Err() As EddError
            Get
                Return _Err
            End Get
            Set(ByVal value As EddError)
                _Err = value
            End Set
        End Property

        ''' <summary>The host's text for a code is its name.</summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Return err.ToString()
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
            Return Nothing
        End Function

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            If Not IsDisabled(code) Then row.SetColumnError(column, WithLine(row.GetColumnError(column), ErrorMessage(code), True))
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal code As EddErrors)
            If Not IsDisabled(code) Then row.RowError = WithLine(row.RowError, ErrorMessage(code), True)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            row.SetColumnError(column, WithLine(row.GetColumnError(column), ErrorMessage(code), False))
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal code As EddErrors)
            row.RowError = WithLine(row.RowError, ErrorMessage(code), False)
        End Sub

        Private Function IsDisabled(ByVal code As EddErrors) As Boolean
            Return Err IsNot Nothing AndAlso Err.GetStatus(code) = EddError.ErrorStatus.Disabled
        End Function

        ''' <summary>The error text with the line once (present True) or without it.</summary>
        Private Shared Function WithLine(ByVal text As String, ByVal line As String, ByVal present As Boolean) As String
            Dim lines As List(Of String) = text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
            lines.Remove(line)
            If present Then lines.Add(line)
            Return String.Join(vbLf, lines)
        End Function
    End Class

End Namespace
