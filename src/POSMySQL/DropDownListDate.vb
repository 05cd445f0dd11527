Namespace POSMySQL.POSControl

    Public Class DropDownListDate_Data
        Public Property Text As String
        Public Property Value As Integer
    End Class

    Public Class DropDownListDate

        ' The years from intRange years before this one to intRange years after it; Text is the plain year in every language.
        Public Function Year(ByVal langID As Integer, ByVal intRange As Integer) As List(Of DropDownListDate_Data)
            Dim objData As New List(Of DropDownListDate_Data)
            For intYear As Integer = Now.Year - intRange To Now.Year + intRange
                objData.Add(New DropDownListDate_Data With {.Text = CStr(intYear), .Value = intYear})
            Next
            Return objData
        End Function

    End Class

End Namespace
