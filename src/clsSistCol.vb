' Holds six System.Drawing.Color values passed to the constructor and exposes each through a
' read-only property. No setter exists, so the values cannot change after construction.
Imports System.Drawing
Public Class clsSistCol
    Dim mColSfondo, mColTesti, mColDett, mColDettTesti, mColSel, mColSelTesti As Color

    ''' <summary>
    ''' The parameters are stored in the same order as the properties below, one per field.
    ''' </summary>
    Public Sub New(ByVal sfondo As Color, ByVal testi As Color, ByVal dett As Color, ByVal dettTesti As Color, ByVal sel As Color, selTesti As Color)
        mColSfondo = sfondo
        mColTesti = testi
        mColDett = dett
        mColDettTesti = dettTesti
        mColSel = sel
        mColSelTesti = selTesti
    End Sub
    ReadOnly Property colSfondo As Color
        Get
            colSfondo = mColSfondo
        End Get

    End Property
    ReadOnly Property colTesti As Color
        Get
            colTesti = mColTesti
        End Get

    End Property
    ReadOnly Property colDett As Color
        Get
            colDett = mColDett
        End Get

    End Property
    ReadOnly Property colDettTesti As Color
        Get
            colDettTesti = mColDettTesti
        End Get

    End Property
    ReadOnly Property colSel As Color
        Get
            colSel = mColSel
        End Get

    End Property
    ReadOnly Property colSelTesti As Color
        Get
            colSelTesti = mColSelTesti
        End Get
    End Property
End Class
