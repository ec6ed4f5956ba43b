Imports System.Globalization

''' <summary>
''' 파일 목록 정렬. Kind 는 열의 Tag: "NUM" 은 크기("1,234.50 KB")를 숫자로,
''' "DATE" 는 날짜(VbDateString)를 날짜 순으로, 그 밖은 글자 순(대소문자 무시)으로 비교한다.
''' </summary>
Public Class ListViewSorter
    Implements IComparer

    Public Property Column As Integer
    Public Property Kind As String
    Public Property Descending As Boolean

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim a As String = CellText(CType(x, ListViewItem))
        Dim b As String = CellText(CType(y, ListViewItem))
        Dim result As Integer
        Select Case Kind
            Case "NUM"
                result = ToNumber(a).CompareTo(ToNumber(b))
            Case "DATE"
                result = ToDate(a).CompareTo(ToDate(b))
            Case Else
                result = String.Compare(a, b, StringComparison.CurrentCultureIgnoreCase)
        End Select
        Return If(Descending, -result, result)
    End Function

    Private Function CellText(item As ListViewItem) As String
        Return If(Column < item.SubItems.Count, item.SubItems(Column).Text, String.Empty)
    End Function

    '"1,234.50 KB" → 1234.5 (단위 앞의 숫자만, 화면과 같은 지역 형식으로 읽는다)
    Private Shared Function ToNumber(text As String) As Double
        Dim value As Double
        Double.TryParse(text.Split(" "c)(0), NumberStyles.Number, CultureInfo.CurrentCulture, value)
        Return value
    End Function

    Private Shared Function ToDate(text As String) As Date
        Dim value As Date
        Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, value)
        Return value
    End Function

End Class
