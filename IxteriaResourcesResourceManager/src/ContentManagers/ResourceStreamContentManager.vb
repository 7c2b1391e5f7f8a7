Imports System.IO
Imports System.Reflection

Namespace Global.Ixteria.Resources.ContentManagers
    ''' <summary>
    ''' Reads assets from the embedded resources of an assembly: "HudFont.xnb" under the root
    ''' "Ixteria_UI" is the resource "Ixteria_UI.HudFont.xnb".
    ''' </summary>
    Public Class ResourceStreamContentManager
        Inherits BasicContentManager

        Private ReadOnly m_resourceRoot As String
        Private ReadOnly m_assembly As Assembly

        ''' <summary>
        ''' Uses the base constructor without a root directory, because asset names are built from
        ''' resourceRoot and a dot rather than from a path.
        ''' </summary>
        Public Sub New(serviceProvider As IServiceProvider, resourceRoot As String, resourceAssembly As Assembly)
            MyBase.New(serviceProvider)
            m_resourceRoot = resourceRoot
            m_assembly = resourceAssembly
        End Sub

        Protected Overrides Function OpenStream(assetName As String) As Stream
            Dim stream = m_assembly.GetManifestResourceStream(m_resourceRoot & "." & assetName)
            ' GetManifestResourceStream returns Nothing for an unknown name, so a missing asset is
            ' raised here as FileNotFoundException carrying assetName.
            If stream Is Nothing Then
                Throw New FileNotFoundException("No embedded resource " & m_resourceRoot & "." & assetName, assetName)
            End If
            Return stream
        End Function

        Public Overrides Function Exists(assetName As String) As Boolean
            ' Builds the name exactly as OpenStream does, so the two agree, and checks it without
            ' opening a stream.
            Return m_assembly.GetManifestResourceInfo(m_resourceRoot & "." & assetName) IsNot Nothing
        End Function
    End Class
End Namespace
