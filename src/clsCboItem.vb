' Pairs a display text with an integer index; ToString returns the text, so controls that render
' items by ToString show only the text.
Imports System.Windows.Forms

Public Structure clsCboItem

    Public testo As String
    Public indice As Integer
    Public Sub New(ByVal newDescr As String, ByVal newIndex As Integer)
        testo = newDescr
        indice = newIndex
    End Sub
    Public Overrides Function ToString() As String
        Return testo
    End Function

End Structure
