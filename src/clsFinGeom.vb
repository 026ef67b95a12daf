''' <summary>
''' This class has no members.
''' </summary>
Public Class clsFinGeom

End Class
Partial Public Class clsFinestra
    ''' <summary>
    ''' Window geometry from its dimensions. Nothing changes while Lw or Hw is 0, so a window
    ''' entered by its area keeps it. Each sash has glass Lg·Hg when bOpa is 0 or 1 and a panel
    ''' Lg·Hg2 when bOpa is 1 or 2; the frame is the rest of Lw·Hw.
    ''' </summary>
    Private Sub calcArea()
        Dim areaVetro, areaPann As Double
        If mLw = 0 Or mHw = 0 Then Exit Sub
        If mBopa < 2 Then areaVetro = mNrAnte * mLg * mHg
        If mBopa > 0 Then areaPann = mNrAnte * mLg * mHg2
        mArea = mLw * mHw
        mAreaTot = 0
        For i As Integer = 0 To 8
            mAreaTot += mArea * mNr(i)
        Next
        trasp.area = areaVetro
        pann.area(0) = areaPann
        telaio.area = mArea - areaVetro - areaPann
        mFf = 1 - areaVetro / mArea
        ' The joint lengths are the perimeters that calcU multiplies by psi.
        giuntoTrasp.lungh = If(mBopa < 2, mNrAnte * 2 * (mLg + mHg), 0)
        giuntoPann.lungh = If(mBopa > 0, mNrAnte * 2 * (mLg + mHg2), 0)
        If mTipoDato >= 1 Then
            calcU()
        End If
    End Sub
End Class
