Imports System.Reflection
Imports Ixteria.Common.Helper

Public Class TypeAndReflectionTests
    ''' <summary>
    ''' A plain object for the conversion and reflection calls, and the private field can only be
    ''' read through reflection.
    ''' </summary>
    Private Class Target
        Public Property Count As Integer
        Public Property Flag As Boolean
        Public Property Ratio As Double
        Private secret As String = "hidden"
    End Class

    <Fact>
    Public Sub GenericCastConvertsOrThrows()
        Assert.Equal(12, ModuleTypeSystem.GenericCast(Of String, Integer)("12"))
        Assert.True(ModuleTypeSystem.GenericCast(Of Object, Boolean)("True"))
        Dim same As Object = New Target
        Assert.Same(same, ModuleTypeSystem.GenericCast(Of Object, Target)(same))
        ' Unparseable text fails with FormatException instead of returning a default.
        Assert.Throws(Of FormatException)(Function() ModuleTypeSystem.GenericCast(Of String, Integer)("twelve"))
    End Sub

    <Fact>
    Public Sub SetValueExConvertsTextOrKeepsOldValue()
        Dim t As New Target
        Dim count As PropertyInfo = GetType(Target).GetProperty("Count")
        ' The text is converted to the property's type, and 5 is the fallback.
        count.SetValueEx(t, "12", 5)
        Assert.Equal(12, t.Count)
        ' Conversion fails here, so the fallback 5 is stored.
        count.SetValueEx(t, "twelve", 5)
        Assert.Equal(5, t.Count)
        GetType(Target).GetProperty("Flag").SetValueEx(t, "True", False)
        Assert.True(t.Flag)
        GetType(Target).GetProperty("Ratio").SetValueEx(t, "1.5", 2.0)
        Assert.Equal(2.0, t.Ratio)
        ' With a converter, its result is stored: "abc".Length gives 3.
        count.SetValueEx(t, "abc", 0, Function(v) v.ToString().Length)
        Assert.Equal(3, t.Count)
        ' A Nothing input ends with the fallback 4 being stored.
        count.SetValueEx(t, Nothing, 4, Function(v) v.ToString().Length)
        Assert.Equal(4, t.Count)
        ' Reads the private field by name through reflection.
        Assert.Equal("hidden", t.GetField(Of String)("secret"))
    End Sub

    ''' <summary>
    ''' NoInlining keeps CallerOfThis as its own stack frame, so one step up reaches the test
    ''' method.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function CallerOfThis() As String
        ' The new StackFrame is CallerOfThis itself, depth 1 moves one frame up, and Item2 is that
        ' method's name.
        Return ModuleHelper.GetCallerInformation(New Diagnostics.StackFrame(), 1).Item2
    End Function

    <Fact>
    Public Sub GetCallerInformationCountsUpFromTheGivenFrame()
        Assert.Equal("GetCallerInformationCountsUpFromTheGivenFrame", CallerOfThis())
        ' Depth 0 names the method that built the frame.
        Assert.Equal("GetCallerInformationCountsUpFromTheGivenFrame", ModuleHelper.GetCallerInformation(New Diagnostics.StackFrame(), 0).Item2)
    End Sub

    <Fact>
    Public Sub CompareableObjectSortsByItsComparison()
        ' b - a reverses the natural order, so larger values sort first.
        Dim descending As Comparison(Of Integer) = Function(a, b) b - a
        Dim items = {New CompareableObject(Of Integer)(1, descending), New CompareableObject(Of Integer)(3, descending)}
        ' Array.Sort without a comparer relies on the element's own comparison, which uses the
        ' given delegate.
        Array.Sort(items)
        Assert.Equal(3, items(0).Value)
    End Sub
End Class
