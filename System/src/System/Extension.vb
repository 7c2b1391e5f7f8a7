' Small standalone helper types that share no state: a wrapper that makes any value sortable
' through a chosen comparison, an EventArgs that carries one typed value, mutable serializable
' tuples of two to four items, and a class whose constructor runs a given action. Each type can be
' used on its own.
Imports Microsoft.Xna.Framework.Graphics
Imports System.Runtime.CompilerServices

Namespace System

    ''' <summary>
    ''' Wraps a value so that sorting by IComparable order uses Comparer instead of the value's own
    ''' ordering.
    ''' </summary>
    Public Class CompareableObject(Of T)
        Implements IComparable(Of CompareableObject(Of T))

        Public Property Value As T
            ''' <summary>
            ''' The comparison that CompareTo uses on the two wrapped values, so a custom comparison
            ''' can reverse or replace the default order.
            ''' </summary>
            Public Property Comparer As Comparison(Of T)
        Public Sub New()
            Me.Value = Nothing
            ' Comparer(Of T).Default picks T's IComparable(Of T) or IComparable, so T must have
            ' one of these unless a comparison is passed.
            Me.Comparer = New Comparison(Of T)(AddressOf Collections.Generic.Comparer(Of T).Default.Compare)
        End Sub
        Public Sub New(obj As T)
            Me.Value = obj
            Me.Comparer = New Comparison(Of T)(AddressOf Collections.Generic.Comparer(Of T).Default.Compare)
        End Sub
        Public Sub New(obj As T, compFun As Comparison(Of T))
            Me.Value = obj
            Me.Comparer = compFun
        End Sub
        ''' <summary>
        ''' Lets a plain T be used where a wrapper is expected, with the default comparison.
        ''' </summary>
        Public Shared Widening Operator CType(obj As T) As CompareableObject(Of T)
            Return New CompareableObject(Of T)(obj)
        End Operator
        Public Function CompareTo(other As CompareableObject(Of T)) As Integer Implements System.IComparable(Of CompareableObject(Of T)).CompareTo
            ' Only this instance's Comparer is used and the other's is ignored, so two wrappers
            ' with different comparisons can order differently depending on which side calls. A
            ' Nothing other fails when other.Value is read.
            Return Comparer(Me.Value, other.Value)
        End Function
    End Class


    ''' <summary>
    ''' This class is for transfering argument into a EventHandler(Of T) with T=EventArgs(Of Your Type)
    ''' for example:
    ''' to 
    ''' Public Event MouseDown(sender As Object, e As EventArgs(Of Microsoft.Xna.Framework.Input.MouseState))
    ''' </summary>
    Public Class EventArgs(Of T)
        Inherits EventArgs
        ''' <summary>
        ''' The payload handed to handlers; the parameterless constructor leaves it at T's default.
        ''' </summary>
        Public Property Value As T
        Public Sub New()
            Me.Value = Nothing
        End Sub
        Public Sub New(v As T)
            Me.Value = v
        End Sub
    End Class

#Region "Tuple extension"
    <Serializable>
    Public Class MutableTuple(Of T1, T2)

        Public Property Item1 As T1
        Public Property Item2 As T2
        Public Sub New()
            Item1 = Nothing
            Item2 = Nothing
        End Sub
        Public Sub New(i1 As T1, i2 As T2)
            Item1 = i1
            Item2 = i2
        End Sub
    End Class
    <Serializable>
    Public Class MutableTuple(Of T1, T2, T3)

        Public Property Item1 As T1
        Public Property Item2 As T2
        Public Property Item3 As T3
        Public Sub New()
            Item1 = Nothing
            Item2 = Nothing
            Item3 = Nothing
        End Sub
        Public Sub New(i1 As T1, i2 As T2, i3 As T3)
            Item1 = i1
            Item2 = i2
            Item3 = i3
        End Sub
    End Class
    <Serializable>
    Public Class MutableTuple(Of T1, T2, T3, T4)

        Public Property Item1 As T1
        Public Property Item2 As T2
        Public Property Item3 As T3
        Public Property Item4 As T4
        Public Sub New()
            Item1 = Nothing
            Item2 = Nothing
            Item3 = Nothing
            Item4 = Nothing
        End Sub
        Public Sub New(i1 As T1, i2 As T2, i3 As T3, i4 As T4)
            Item1 = i1
            Item2 = i2
            Item3 = i3
            Item4 = i4
        End Sub
    End Class
#End Region

#Region "Extension methods"

    Public Class StaticInitializer
        ''' <summary>
        ''' The action runs once, right away, on the constructing thread, so assigning a new
        ''' instance to a field runs the code when that field is initialized.
        ''' </summary>
        Public Sub New(act As Action)
            act.Invoke
        End Sub
    End Class

#End Region

End Namespace
