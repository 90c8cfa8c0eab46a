Namespace Global.xCore
    Public Module xCommon
        ''' <summary>Shorthand for String.Format.</summary>
        Public Function F(ByVal format As String, ByVal ParamArray args As Object()) As String
            Return String.Format(format, args)
        End Function

        ''' <summary>The default where value is Nothing or DBNull, else value as an Integer.</summary>
        Public Function NzInt(ByVal value As Object, ByVal [default] As Integer) As Integer
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return [default]
            Return CInt(value)
        End Function
    End Module
End Namespace
