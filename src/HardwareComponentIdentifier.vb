' Identifies a hardware component by pairing a hardware type with an unsigned number, with value
' equality and a total ordering. The ordering compares the hardware type first and the number
' second, and CompareTo turns the < and > operators into -1, 0 or 1 so identifiers can be sorted.
Imports NorsaRo.PLCDefinitions

Public Class HardwareComponentIdentifier
	Implements IComparable(Of HardwareComponentIdentifier)

	Private _HardwareID As PLCHARDWARETYPE
	Private _UniqueID As UInteger

	Public ReadOnly Property HardwareID As PLCHARDWARETYPE
		Get
			Return _HardwareID
		End Get
	End Property

	Public ReadOnly Property UniqueID As UInteger
		Get
			Return _UniqueID
		End Get
	End Property

	Public Sub New(hId As PLCHARDWARETYPE, uID As UInteger)
		_HardwareID = hId
		_UniqueID = uID
	End Sub

	''' <summary>
	''' Same reference returns True at once. Any other identifier is compared field by field through
	''' the = operator. Objects of any other type are unequal.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean
		If MyBase.Equals(obj) Then Return True
		If TypeOf obj Is HardwareComponentIdentifier Then
			Return Me = DirectCast(obj, HardwareComponentIdentifier)
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Lets callers test against a raw type and number without building an identifier.
	''' </summary>
	Public Overloads Function Equals(hId As PLCHARDWARETYPE, uID As UInteger) As Boolean
		Return HardwareID = hId And uID = UniqueID
	End Function

	Public Shared Operator =(lhs As HardwareComponentIdentifier, rhs As HardwareComponentIdentifier) As Boolean
		Return lhs.HardwareID = rhs.HardwareID And lhs.UniqueID = rhs.UniqueID
	End Operator

	Public Shared Operator <>(lhs As HardwareComponentIdentifier, rhs As HardwareComponentIdentifier) As Boolean
		Return Not (lhs = rhs)
	End Operator

	''' <summary>
	''' Lexicographic order. With equal types, numbers 3 and 5 give True. With different types, the
	''' types decide whatever the numbers are.
	''' </summary>
	Public Shared Operator <(lhs As HardwareComponentIdentifier, rhs As HardwareComponentIdentifier) As Boolean
		If lhs.HardwareID = rhs.HardwareID Then
			Return lhs.UniqueID < rhs.UniqueID
		Else
			Return lhs.HardwareID < rhs.HardwareID
		End If
	End Operator

	Public Shared Operator >(lhs As HardwareComponentIdentifier, rhs As HardwareComponentIdentifier) As Boolean
		' Swaps the operands of < so both operators share one ordering rule.
		Return rhs < lhs
	End Operator

	Public Function CompareTo(obj As HardwareComponentIdentifier) As Integer Implements IComparable(Of HardwareComponentIdentifier).CompareTo
		' Equal fields fall through to 0, which agrees with the = operator.
		If Me < obj Then
			Return -1
		ElseIf Me > obj Then
			Return 1
		Else
			Return 0
		End If
	End Function
End Class
