Module Utilitats
    ''' <summary>Appends the text, with its time, to CrystalReportsViewer.log beside the program.</summary>
    Public Sub log(ByVal texto As String)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrystalReportsViewer.log"), Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") & texto & Environment.NewLine)
    End Sub
End Module

''' <summary>The program's texts in the user's language.</summary>
Module idioma
    ''' <summary>
    ''' The text for numero in idioma.txt beside the program, whose lines read "numero=text";
    ''' valorDef when the file or the number is missing.
    ''' </summary>
    Public Function Tradueix(ByVal numero As String, ByVal valorDef As String) As String
        Dim fitxer As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idioma.txt")
        If File.Exists(fitxer) Then
            For Each linia As String In File.ReadAllLines(fitxer)
                Dim parts() As String = linia.Split(New Char() {"="c}, 2)
                If parts.Length = 2 AndAlso parts(0).Trim = numero Then Return parts(1)
            Next
        End If
        Return valorDef
    End Function
End Module
