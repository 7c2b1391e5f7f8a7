Option Explicit On
Option Strict On
Imports System

Namespace Algorithm
''' -----------------------------------------------------------------------------
''' Class:	Math
''' 
''' ----------------------------------------------------------------------------
Public MustInherit Class Math

#Region "Property&Field＆Attachment"

#End Region

#Region "Constructor&Destructor"
#End Region

#Region "Method"

    ''' <summary>
    ''' One generator for every call: generators made in quick succession share their time-based
    ''' seed, and so their numbers.
    ''' </summary>
    Private Shared ReadOnly s_random As New Random()

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     ランダムな浮動小数点数を返します。値の範囲はmin以上max未満です。
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function RandomBetween(min As Single, max As Single) As Single
        ' NextDouble lies in [0, 1) and is mapped onto [min, max). For example, min 2, max 5 and
        ' 0.5 give 3.5.
        Return CSng(min + (s_random.NextDouble() * (max - min)))
    End Function

#End Region

#Region "Event"
#End Region

End Class
End Namespace
