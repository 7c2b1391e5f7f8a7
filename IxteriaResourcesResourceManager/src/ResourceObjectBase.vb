' Base for the named, file-backed resources (sounds, fonts, textures), each loaded through an XNA
' Game by the derived class's Load. Name, FileName and IsLoaded are common state. Load
' implementations return early when IsLoaded is already True. Disposal follows the IDisposable
' pattern, with derived classes releasing their own objects before calling this base.
Imports Microsoft.Xna.Framework
Imports Ixteria.Foundation.Diagnostics

<Serializable()> _
Public MustInherit Class ResourceObjectBase
    Implements System.IDisposable

    Public Property Name As String

    Public Property FileName As String

    ' #Determine whether the item is loaded into memeory from the hard disk. 
    Public Property IsLoaded As Boolean

    Public Sub New()
        Me.Name = ""
        Me.FileName = ""
        Me.IsLoaded = False
    End Sub

    Public Sub New(ByVal name As String, ByVal fileName As String)
        Me.Name = name
        Me.FileName = fileName
        Me.IsLoaded = False
    End Sub


    Private disposedValue As Boolean

    ''' <summary>
    ''' The base only records that disposal happened; derived overrides release their own resources
    ''' before calling it.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.Dispose(True)
        ' No finalizer is declared here, so this suppression only matters if a derived class adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub

    Public MustOverride Function Load(ByVal g As Game) As Boolean
End Class
