Namespace ToolsFun

    ''' <summary>C-style string-to-number helpers.</summary>
    Public Module StrFun

        ''' <summary>The integer at the start of the text, as C's atoi reads it: "113:0437" gives 113, "IN (2,3)" gives 0.</summary>
        Public Function atoi(ByVal Value As Object) As Integer
            Dim m = System.Text.RegularExpressions.Regex.Match(Value & "", "^\s*[-+]?\d+")
            If Not m.Success Then Return 0
            Return CInt(m.Value)
        End Function

        ''' <summary>The number at the start of the text, or 0 when there is none.</summary>
        Public Function atof(ByVal Value As Object) As Double
            Dim m = System.Text.RegularExpressions.Regex.Match(Value & "", "^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?")
            If Not m.Success Then Return 0
            Return Double.Parse(m.Value, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
