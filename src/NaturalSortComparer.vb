''' <summary>
''' Orders items by name in natural order: runs of digits compare as numbers, so "Tag2" comes
''' before "Tag10" and "Arr[9]" before "Arr[10]". Letters compare without regard to case.
''' </summary>
Public MustInherit Class NaturalSortComparer(Of T)
    Implements IComparer(Of T)

    Private ReadOnly _nameSelector As Func(Of T, String)

    Protected Sub New(nameSelector As Func(Of T, String))
        _nameSelector = nameSelector
    End Sub

    Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
        Dim a = If(_nameSelector(x), "")
        Dim b = If(_nameSelector(y), "")
        Dim i = 0
        Dim j = 0

        While i < a.Length AndAlso j < b.Length
            If Char.IsAsciiDigit(a(i)) AndAlso Char.IsAsciiDigit(b(j)) Then
                ' Compare the two digit runs as numbers: without leading zeros, the longer run is
                ' the larger number, and runs of equal length compare digit by digit.
                Dim startA = i
                Dim startB = j
                While i < a.Length AndAlso Char.IsAsciiDigit(a(i))
                    i += 1
                End While
                While j < b.Length AndAlso Char.IsAsciiDigit(b(j))
                    j += 1
                End While
                Dim numberA = a.Substring(startA, i - startA).TrimStart("0"c)
                Dim numberB = b.Substring(startB, j - startB).TrimStart("0"c)
                If numberA.Length <> numberB.Length Then Return numberA.Length.CompareTo(numberB.Length)
                Dim result = String.CompareOrdinal(numberA, numberB)
                If result <> 0 Then Return result
            Else
                Dim result = Char.ToUpperInvariant(a(i)).CompareTo(Char.ToUpperInvariant(b(j)))
                If result <> 0 Then Return result
                i += 1
                j += 1
            End If
        End While

        ' The shorter remainder comes first; names equal so far are ordered exactly.
        Dim remainder = (a.Length - i).CompareTo(b.Length - j)
        Return If(remainder <> 0, remainder, String.CompareOrdinal(a, b))
    End Function
End Class

Public NotInheritable Class SymbolInstanceNaturalSortComparer
    Inherits NaturalSortComparer(Of SymbolInstance)
    Public Shared ReadOnly Instance As New SymbolInstanceNaturalSortComparer()

    Private Sub New()
        MyBase.New(Function(symbol) symbol.SymbolName)
    End Sub
End Class

Public NotInheritable Class TagInfoNaturalSortComparer
    Inherits NaturalSortComparer(Of TagInfo)
    Public Shared ReadOnly Instance As New TagInfoNaturalSortComparer()

    Private Sub New()
        MyBase.New(Function(tag) tag.TagName)
    End Sub
End Class

Public NotInheritable Class LogixTagNaturalSortComparer
    Inherits NaturalSortComparer(Of LogixTag)
    Public Shared ReadOnly Instance As New LogixTagNaturalSortComparer()

    Private Sub New()
        MyBase.New(Function(tag) tag.Name)
    End Sub
End Class
