Imports System.Reflection
Imports System.Web.UI.WebControls

Public Class GenericComparer(Of T)
    Implements IComparer(Of T)

    Private m_sortDirection As System.Web.UI.WebControls.SortDirection
    Private sortExpression As String

    Public Property SortDirection() As SortDirection
        Get
            Return m_sortDirection
        End Get
        Set(ByVal value As SortDirection)
            m_sortDirection = value
        End Set
    End Property
    Public Sub New(ByVal sortExpression As String, ByVal sortDirection As SortDirection)
        Me.sortExpression = sortExpression
        Me.m_sortDirection = sortDirection
    End Sub
    Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements System.Collections.Generic.IComparer(Of T).Compare
        ' The property is looked up by name on every comparison. If sortExpression is not a public
        ' property of T, this returns Nothing and the next line throws. Values must implement
        ' IComparable, or CType throws.
        Dim propertyInfo As PropertyInfo = GetType(T).GetProperty(sortExpression)
        Dim obj1 As IComparable = CType(propertyInfo.GetValue(x, Nothing), IComparable)
        Dim obj2 As IComparable = CType(propertyInfo.GetValue(y, Nothing), IComparable)

        ' Descending simply swaps the operands: comparing 3 with 5 gives a negative result
        ' ascending and a positive one descending. Comparer.Default sorts Nothing before any
        ' value.
        If (SortDirection = System.Web.UI.WebControls.SortDirection.Ascending) Then
            Return System.Collections.Comparer.Default.Compare(obj1, obj2)
        Else
            Return System.Collections.Comparer.Default.Compare(obj2, obj1)
        End If
    End Function
End Class
