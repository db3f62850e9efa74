''' <summary>
''' Holds one entity context per repository, created on first use and reused for every later query.
''' </summary>
Public Class FenvaRelBaseRespository
    Implements IDisposable
    Private _MainFenvaRel As FenvaRelGraphEntities

    Public Property MainFenvaRel() As FenvaRelGraphEntities
        Get
            If IsNothing(_MainFenvaRel) Then
                _MainFenvaRel = New FenvaRelGraphEntities
            End If
            Return _MainFenvaRel
        End Get
        Set(ByVal value As FenvaRelGraphEntities)
            ' Lets a caller supply the context instead of the lazily created one.
            _MainFenvaRel = value
        End Set
    End Property

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes a second Dispose call do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _MainFenvaRel IsNot Nothing Then _MainFenvaRel.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
