' Keeps registries for pairing INotifyPropertyChanged objects. Each object maps to a PairInfo
' holding its source or target role and a shared pair key. That key maps to both entries and to
' the property-name lists.
Imports System.ComponentModel
Imports System.Collections.Concurrent

Public Module SyncroniztionObjectManager

	''' <summary>
	''' Counter for handing out pair keys.
	''' </summary>
	Private nextKey As UInteger = 0

	Private Class PairInfo
		Public Reference As INotifyPropertyChanged
		Public IsSource As Boolean
		Public PairKey As UInteger
	End Class

	Private syncronizationPairKeys As New Dictionary(Of INotifyPropertyChanged, PairInfo)
	Private syncronizationPairs As New Dictionary(Of UInteger, (PairInfo, PairInfo))

	Private Class SyncronizationProperties
		Public SourceProps As List(Of String)
		Public TargetProps As List(Of String)
	End Class

	Private syncronizationList As New ConcurrentDictionary(Of UInteger, SyncronizationProperties)

	Private Sub OnPropertyChange(obj As INotifyPropertyChanged, args As PropertyChangedEventArgs)
		Dim tmpPair As PairInfo = syncronizationPairKeys(obj)
	End Sub

	Public Sub RegisterSynchronizedObjects(source As INotifyPropertyChanged, target As INotifyPropertyChanged)

	End Sub
End Module
