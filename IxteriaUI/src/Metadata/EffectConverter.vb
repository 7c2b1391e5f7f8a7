Imports System.ComponentModel
Imports Ixteria.Graphics.Effects
Imports Ixteria.Core.Services
Imports Microsoft.Xna.Framework

Namespace Metadata
Public Class EffectConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' An unknown name makes the dictionary indexer throw KeyNotFoundException.
        Return GetEffects()(text)
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function

    Public Overrides Function ConvertToInvariantString(ByVal value As Object) As String
        If TypeOf value Is EffectBase Then
            ' Matches by reference, not equality; an effect missing from the dictionary makes
            ' First throw, and one stored under several names gives the first key enumerated.
            Return GetEffects().First(Function(item) item.Value Is value).Key
        Else
            ' Nothing and any value that is not an effect give an empty string.
            Return ""
        End If
    End Function

    Public Overrides Function ConvertToString(ByVal value As Object) As String
        Return Me.ConvertToInvariantString(value)
    End Function

    Private Function GetEffects() As Dictionary(Of String, EffectBase)
        ' The game object must implement IGameParameterService, else DirectCast throws.
        Return DirectCast(Game, IGameParameterService).Effects
    End Function
End Class
End Namespace
