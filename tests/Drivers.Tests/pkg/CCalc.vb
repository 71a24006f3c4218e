Imports System.Runtime.InteropServices

Namespace mitetia.wskDemo

	''' <summary>a package class driven through sess/com: members with in and out parameters of each
	''' type (s, i, d, b), a property, and a state kept between the calls on one object</summary>
	<ProgId("mitetia.wskDemo.Calc")>
	Public Class CCalc
		Public Property Name As String = ""
		Private m_iSum As Integer

		Public Function Describe(s As String, i As Integer, d As Double, b As Boolean) As String
			Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}|{1}|{2}|{3}|{4}", Name, s, i * 2, d / 2, Not b)
		End Function

		Public Function Add(i As Integer) As Integer
			m_iSum += i
			Return m_iSum
		End Function

		Public Sub Twice(ByRef s As String, ByRef i As Integer, ByRef d As Double, ByRef b As Boolean)
			s &= s
			i *= 2
			d *= 2
			b = Not b
		End Sub
	End Class

End Namespace
