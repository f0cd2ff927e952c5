Imports System.Runtime.InteropServices
Public Module Util
	''' <summary>
	''' Returns whether a value is between or equal to two other numbers
	''' </summary>
	''' <param name="A">Minimum boundary</param>
	''' <param name="Value">Value to test</param>
	''' <param name="B">Maximum boundary</param>
	''' <param name="BothWays">If set to True for BothWays, then it will also 
	''' test between or equal to the other way around the other way, or "between B and A".</param> 
	''' <returns>Boolean</returns>
	Public Function Between(A, Value, B, Optional BothWays = False) As Boolean
		Between = (Value >= A) AndAlso (Value <= B)
		' AndAlso binds tighter than OrElse, so this also accepts Value lying between B and A.
		' Between(10, 5, 1) is False, and True with BothWays.
		If BothWays Then Between = Between OrElse (Value >= B) AndAlso (Value <= A)
	End Function

	''' <summary>
	''' Returns a value held within two other numbers
	''' </summary>
	''' <param name="Min">Minimum boundary</param>
	''' <param name="Value">Value to hold</param>
	''' <param name="Max">Maximum boundary</param>
	''' <returns>Min when Value is below it, Max when Value is above it, else Value</returns>
	Public Function Limit(Min, Value, Max)
		Limit = If(Value < Min, Min, If(Value > Max, Max, Value))
	End Function

	''' <summary>
	''' Returns a number as text with a fixed number of decimals
	''' </summary>
	''' <param name="Value">Number to show</param>
	''' <param name="Decimals">Number of decimals, one when none is given</param>
	''' <returns>String</returns>
	Public Function StringValue(Value, Optional Decimals = 1) As String
		StringValue = CDbl(Value).ToString("F" & Decimals)
	End Function

	''' <summary>
	''' Generates and runs an Action (Delegate Sub with not parameters) on a New Thread
	''' </summary>
	''' <param name="Priority">The ThreadPriority of the new Thread</param>
	''' <param name="Start">The Action that runs</param>
	''' <returns>The new Thread that was created</returns> 
	Public Function RunThread(Priority As Threading.ThreadPriority, Start As Threading.ThreadStart) As Threading.Thread
		RunThread = New Threading.Thread(Start)
		' Priority is set before Start so the thread runs at it from the outset. A new Thread is a
		' foreground thread and keeps the process alive until it ends.
		RunThread.Priority = Priority
		RunThread.Start()
	End Function
	''' <summary>
	''' Generates and runs an Action (Delegate Sub with no parameters) on a New Thread
	''' </summary>
	''' <param name="Start">The Action that runs</param>
	''' <returns>The new Thread that was created</returns>
	Public Function RunThread(Start As Threading.ThreadStart) As Threading.Thread
		 Return RunThread(Threading.ThreadPriority.Normal, Start)
	End Function

	''' <summary>
	''' A class that is used to calculate the Average of a series of samples
	''' </summary>
	Public Class SimpleMovingAverage
		Private samples As CircularList(Of Single)
		Protected total As Single
		''' <summary>
		''' Returns the calculated Average 
		''' </summary>
		Public ReadOnly Property Average As Single
			Get
				If samples.Count = 0 Then Throw New ApplicationException("Number of samples Is 0.")
				Return total / samples.Count
			End Get
		End Property
		''' <summary>
		''' Default constructor for the SimpleMovingAverage class
		''' </summary>
		''' <param name="numSamples">The maximum samples to use for the basis of the Average value</param>
		Public Sub New(numSamples As Integer)
			If numSamples <= 0 Then Throw New ArgumentOutOfRangeException("numSamples can't be negative or 0.")
			samples = New CircularList(Of Single)(numSamples)
			' The window starts full of zeros, so early averages are pulled toward 0. With 4
			' slots, adding a single 8 gives an average of 2, not 8.
			InitializeSamples(0)
		End Sub
		''' <summary>
		''' Adds a sample to be tallied for the Average calculation
		''' </summary>
		''' <param name="val">The value of the sample to be added</param>
		Public Sub AddSample(val As Single)
			' Infinite and NaN values are dropped without advancing the index, so they never enter
			' the total.
			If IsNumeric(val) AndAlso (Not Single.IsInfinity(val)) AndAlso Not Single.IsNaN(val) Then
				' Once every slot is filled, the slot at the current index holds the oldest
				' sample, so it leaves the total before it is overwritten. For example, a window
				' of 3 holding 1, 2 and 3 has a total of 6; adding 4 replaces the 1, giving a
				' total of 9 and an average of 3.
				If samples.Count = samples.Length Then total -= samples.Value
				samples.Value = val
				total += val
				samples.Next()
			End If
		End Sub
		''' <summary>
		''' Not typically used, but is used to wipe out all samples and the total created by those samples
		''' </summary>
		Public Sub ClearSamples()
			total = 0
			samples.Clear()
		End Sub
		''' <summary>
		''' Overrides the existing values for all samples with the value provided
		''' </summary>
		''' <param name="v">The value to set all of the samples to</param>
		Public Sub InitializeSamples(v As Single)
			samples.SetAll(v)
			' The total is kept equal to the sum of all slots, for example 2.5 in 4 slots gives
			' 10.
			total = v * samples.Length
		End Sub
		''' <summary>
		''' The maximum number of samples to be used for the Average calculation. A new instance will need to be created using the maximum desired length to set the number of samples
		''' </summary>
		Public Property numSamples As Integer
			Get
				' This reports filled slots, which equals the capacity except after ClearSamples.
				Return samples.Count
			End Get
			Set(ByVal value As Integer)
				If value > 0 Then
					Dim OldAverage = 0.0F
					' Average throws when Count is 0, so it is only read when samples exist.
					If samples.Count>0 Then OldAverage= Average
					' Resizing discards the individual samples. The new window is filled with the
					' old average so Average does not jump. For example, an average of 3 resized
					' to 10 slots gives ten 3s and a total of 30.
					samples = New CircularList(Of Single)(value)
					InitializeSamples(OldAverage)
				Else
					Throw New ArgumentOutOfRangeException("numSamples can't be negative or 0.")
				End If
			End Set
		End Property
		''' <summary>
		''' This is a custom simplified circular list that allows rerouting the index to the start of the list 
		''' if the indexes number of slots exceed the amount of Items (&lt; Int32.MaxValue).
		''' It was designed to operate like a non-functioning customized version of Queues or Buffers
		''' </summary>
		''' <typeparam name="T">
		''' Any data type or Object can be assigned to any element of the list as long as there are no declared conversions to the 
		''' defined type, or Object 
		''' </typeparam>
		Public Class CircularList(Of T)
			Implements IEnumerator(Of T)
			Protected items As T()
			Protected idx As Int32
			Protected loaded As Boolean
			Protected enumIdx As Int32
			''' <summary>
			''' Default constructor for the CircularList class
			''' </summary>
			''' <param name="numItems">The number of elements that the list should have</param>
			Public Sub New(numItems As Int32)
				If numItems <= 0 Then Throw New ArgumentOutOfRangeException("numItems can't be negative or 0.")
				ReDim items(numItems - 1)
				idx = 0
				loaded = False
				enumIdx = -1
			End Sub
			''' <summary>
			''' Returns the index of current slot pointed at by the Index
			''' </summary>
			Public ReadOnly Property Index As Int32
				Get
					Return idx
				End Get
			End Property
			''' <summary>
			''' Properties used to get and set the value of the current element pointed to by the Index
			''' </summary>
			Public Property Value As T
				Get
					Return items(idx)
				End Get
				Set
					items(idx) = Value
				End Set
			End Property
			''' <summary>
			''' Returns the number of elements tracked by the CircularList
			''' </summary>
			Public ReadOnly Property Count As Int32
				Get
					Return If(loaded, items.Length, idx)
				End Get
			End Property
			''' <summary>
			''' Returns the length of the internal Array that holds the data
			''' </summary>
			Public ReadOnly Property Length As Int32
				Get
					Return items.Length
				End Get
			End Property
			''' <summary>
			''' Allows use of the item by creating an object of the appropriate type and assigning it with the same name as the instance of the class.
			''' </summary>
			Default Public Property Item(index As Int32) As T
				Get
					RangeCheck(index)
					Return items(index)
				End Get
				Set(value As T)
					RangeCheck(index)
					items(index) = value
				End Set
			End Property
			''' <summary>
			''' Sets the Index to point to the next slot in the list. 
			''' If it is at the end of the list then it will set the index to the beginning of the list area
			''' </summary>
			Public Sub [Next]()
				' idx is the next slot to write. With a Length of 3 it goes 0, 1, 2, then back to
				' 0 with loaded set True, after which Count reports the full Length.
				If Threading.Interlocked.Increment(idx) = items.Length Then
					idx = 0
					loaded = True
				End If
			End Sub
			''' <summary>
			''' Clears out all items from within the list
			''' </summary>
			Public Sub Clear()
				' Count drops to 0 here, so Average throws until a sample is added.
				idx = 0
				items.Initialize()
				loaded = False
			End Sub
			''' <summary>
			''' Sets all of the elements within the list to a specific value
			''' </summary>
			''' <param name="val">The value that the elements are to be set to</param>
			Public Sub SetAll(val As T)
				idx = 0
				' SetAll marks the list as loaded, so Count equals Length at once.
				loaded = True
				For ctr As Int32 = 0 To items.Length - 1
					items(ctr) = val
				Next
			End Sub
			Protected Sub RangeCheck(index As Int32)
				If index < 0 Then Throw New ArgumentOutOfRangeException("Indexer cannot be less than 0.")
				If index >= items.Length Then Throw New ArgumentOutOfRangeException("Indexer cannot be greater than or equal to the number of items in the collection.")
			End Sub
			''' <summary>
			''' Returns this instance so that the class can be enumerated
			''' </summary>
			''' <returns>this</returns>
			Public Function GetEnumerator() As IEnumerator(Of T)
				' The list is its own enumerator, so all loops over one instance share a single
				' enumIdx.
				Return Me
			End Function
			''' <summary>
			''' A property that can be used to enumerate the current item, starting at the 0 index
			''' </summary>
			Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
				Get
					' Before the first MoveNext, enumIdx is -1, which RangeCheck rejects.
					Return Item(enumIdx)
				End Get
			End Property
			Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
				Get
					Return Current
				End Get
			End Property
			''' <summary>
			''' Stub for compatibility with IEnumerator
			''' </summary>
			Public Sub Dispose() Implements IDisposable.Dispose

			End Sub
			''' <summary>
			''' A function that can be used to enumerate through the items in conjunction with a while loop
			''' </summary>
			''' <returns>True if there are more items to enumerate through, or returns False if not</returns>
			Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
				Dim res As Boolean
				enumIdx += 1
				' Enumeration runs in array order from slot 0, not from the oldest sample. It
				' resets at the end so the next loop starts over.
				res = (enumIdx < Count)
				If Not res Then
					Reset()
				End If
				Return res
			End Function
			''' <summary>
			''' A procedure that sets the value used to enumerate the list to -1 so it can enumerate through the items
			''' </summary>
			Public Sub Reset() Implements IEnumerator.Reset
				enumIdx = -1
			End Sub
		End Class

	End Class
	Public Class OnDelayTimer
		Dim Watch As New Stopwatch
		''' <summary>
		''' The default preset is 500 ms.
		''' </summary>
		Dim _PT As Integer = 500
		Public Sub New()
			' The stopwatch runs from construction, so Input reads True and IsTimeUp turns True
			' after the preset even if UpdateInput is never called.
			Watch.Start()
		End Sub
		Public Property PresetTime As Int32
			Get
				Return _PT
			End Get
			Set(value As Int32)
				_PT = value
			End Set
		End Property
		Public Property Input As Boolean
			Get
				' Input is not stored; it reports whether the stopwatch is running.
				Return Watch.IsRunning
			End Get
			Set(value As Boolean)
				UpdateInput(value)
			End Set
		End Property
		Public ReadOnly Property ElapsedTime As Int32
			Get
				Return Watch.ElapsedMilliseconds
			End Get
		End Property
		''' <summary>
		''' Returns the output state, which is based upon if the Preset 
		''' time has expired (when the output turns True).
		''' 
		''' The output is True as long as Input holds it True with the
		''' Time Elapsed greater than the Preset Time.
		''' </summary>
		''' <returns>Boolean</returns>
		Public Function IsTimeUp() As Boolean
			Return (Watch.ElapsedMilliseconds >= _PT)
		End Function
		''' <summary>
		''' Returns the output state, which is based upon if the Preset 
		''' time has expired (when the output turns True).
		''' 
		''' The output is True as long as Input holds it True with the
		''' Time Elapsed greater than the Preset Time.
		''' </summary>
		''' <param name="PT">Time is milliseconds</param>
		''' <returns>Boolean</returns>
		Public Function IsTimeUp(PT As Int32) As Boolean
			_PT = PT
			Return IsTimeUp()
		End Function
		''' <summary>
		''' Returns the output state, which is based upon if the Preset 
		''' time has expired (when the output turns True).
		''' 
		''' The output is True as long as Input holds it True with the
		''' Time Elapsed greater than the Preset Time.
		''' </summary>
		''' <returns>Boolean</returns>
		Public Function UpdateInput(ByRef Input As Boolean) As Boolean
			If Input Then
				' Start does nothing on a running stopwatch, so time keeps accumulating while
				' Input stays True. Reset zeroes it, so the output drops as soon as Input goes
				' False. With a preset of 500, holding True for 600 ms returns True.
				Watch.Start()
			Else
				Watch.Reset()
			End If
			Return IsTimeUp()
		End Function
		''' <summary>
		''' Returns the output state, which is based upon if the Preset 
		''' time has expired (when the output turns True).
		''' 
		''' The output is True as long as Input holds it True with the
		''' Time Elapsed greater than the Preset Time.
		''' </summary>
		''' <returns>Boolean</returns>
		Public Function UpdateInput(ByRef Input As Boolean, PT As Int32) As Boolean
			_PT = PT
			Return UpdateInput(Input)
		End Function
		''' <summary>
		''' Restarts the timer without recycling the Input value
		''' </summary>
		Public Sub Restart()
			' Restart leaves the stopwatch running, so Input reads True afterward.
			Watch.Restart()
		End Sub
	End Class

	Public Class IndexedDictionary(Of TKey, TValue)
		Inherits Dictionary(Of TKey, TValue)
		''' <summary>
		''' Each instance reserves room for 1,500,000 keys in both lists, whichever mode it uses.
		''' </summary>
		Protected _KeyCollection As New List(Of TKey)(1500000)
		Protected _SortedKeyCollection As New SortedList(Of TKey, TKey)(1500000)
		Protected _ReplaceDuplicateKeys As Boolean = False
		Protected _ThrowErrorOnInvalidRemove As Boolean = False
		Protected _Sorted As Boolean = False
		Sub New(Optional Sorted As Boolean = False, Optional ReplaceDuplicateKeys As Boolean = False, Optional bThrowErrorOnInvalidRemove As Boolean = False)
			_Sorted = Sorted
			_ReplaceDuplicateKeys = ReplaceDuplicateKeys
			_ThrowErrorOnInvalidRemove = bThrowErrorOnInvalidRemove
		End Sub
		''' <summary>
		''' If False, then when trying to add a Key-Value pair, an exception will be thrown. 
		''' If True, then instead of throwing an exception, any existing Key will be replaced
		''' </summary>
		ReadOnly Property ReplaceDuplicateKeys As Boolean
			Get
				Return _ReplaceDuplicateKeys
			End Get
		End Property
		''' <summary>
		''' Throws an Exception if an attempt to remove an invalid Key or Index is made
		''' </summary>
		ReadOnly Property ThrowErrorOnInvalidRemove As Boolean
			Get
				Return _ThrowErrorOnInvalidRemove
			End Get
		End Property
		''' <summary>
		''' If the Keys are also being stored within a SortedList than this will be true
		''' </summary>
		ReadOnly Property IsSorted As Boolean
			Get
				Return _Sorted
			End Get
		End Property
		''' <summary>
		''' Returns true if there are no Key-Value pairs
		''' </summary>
		ReadOnly Property IsEmpty As Boolean
			Get
				Return Count = 0
			End Get
		End Property
		''' <summary>
		''' Returns true is a Key exists
		''' </summary>
		Public Function Contains(Key As TKey) As Boolean
			Return MyBase.ContainsKey(Key)
		End Function
		''' <summary>
		''' Adds a Key-Value pair
		''' </summary>
		Public Overloads Sub Add(Key As TKey, Item As TValue)
			' An Index of -1 appends the key at the end.
			AddAt(-1, Key, Item)
		End Sub
		''' <summary>
		''' Adds a Key-Value pair at a specific Index
		''' </summary>
		Public Sub AddAt(Index As Integer, Key As TKey, Item As TValue)
			' An Index past the key list throws before anything is added, as Insert would after.
			If Not _Sorted AndAlso (Index < -1 OrElse Index > _KeyCollection.Count) Then Throw New ArgumentOutOfRangeException("Index")
			' A replaced key loses its old position and is placed again like a new key. Without
			' replacement, MyBase.Add throws on a duplicate.
			If _ReplaceDuplicateKeys AndAlso ContainsKey(Key) Then Remove(Key)
			' The base dictionary is added to before the key lists, so a duplicate-key exception
			' leaves both lists unchanged.
			MyBase.Add(Key, Item)
			If _Sorted Then
				' In sorted mode Index is ignored; a key's position follows the key order.
				_SortedKeyCollection.Add(Key, Key)
			Else
				If Index = -1 Then
					_KeyCollection.Add(Key)
				Else
					_KeyCollection.Insert(Index, Key)
				End If
			End If
		End Sub
		''' <summary>
		''' Removes the Key-Value pair at a specific Index
		''' </summary>
		Public Overloads Sub RemoveAt(Index As Integer)
			' Without the flag, a bad index throws from the key list instead.
			If _ThrowErrorOnInvalidRemove AndAlso (Index < 0 OrElse Not Index < Count) Then Throw New Exception("Cannot remove invalid Index")
			If _Sorted Then
				Remove(_SortedKeyCollection.Keys(Index))
			Else
				Remove(_KeyCollection(Index))
			End If
		End Sub
		''' <summary>
		''' Removes the Key-Value pair with the specified Key
		''' </summary>
		Public Overloads Sub Remove(Key As TKey)
			Dim KeyExists As Boolean = ContainsKey(Key)
			If _ThrowErrorOnInvalidRemove AndAlso Not KeyExists Then Throw New Exception("Key does not exist within the Dictionary")
			If KeyExists Then
				' Only one of the two key lists holds keys for a given mode; removing from the
				' other has no effect.
				_KeyCollection.Remove(Key)
				_SortedKeyCollection.Remove(Key)
				MyBase.Remove(Key)
			End If
		End Sub
		''' <summary>
		''' Returns a Key by passing its Index
		''' </summary>
		Public Function GetKeyByIndex(Index As Integer) As TKey
			If Index < 0 Then Throw New Exception("Invalid index: " & Index)
			If _Sorted Then
				Return _SortedKeyCollection.ElementAt(Index).Key
			Else
				Return _KeyCollection(Index)
			End If
		End Function
		''' <summary>
		''' Returns True is the Key exists
		''' </summary>
		Overloads Function ContainsKey(Key As TKey) As Boolean
			Return MyBase.ContainsKey(Key)
		End Function
		''' <summary>
		''' Clears everything from the Dictionary
		''' </summary>
		Overloads Sub Clear()
			MyBase.Clear()
			_KeyCollection.Clear()
			_SortedKeyCollection.Clear()
		End Sub
		''' <summary>
		''' Returns the Index using a predicate
		''' </summary>
		Public Function GetIndex(predicate As Predicate(Of TKey)) As Integer
			' In sorted mode _KeyCollection stays empty, so this search returns -1.
			Return _KeyCollection.FindIndex(predicate)
		End Function
		''' <summary>
		''' Returns the Index using a Key
		''' </summary>
		Public Function GetIndex(Key As TKey) As Integer
			If _Sorted Then
				Return _SortedKeyCollection.IndexOfKey(Key)
			Else
				Return _KeyCollection.IndexOf(Key)
			End If
		End Function
		''' <summary>
		''' Returns a Value using the Key
		''' </summary>
		Default Overloads Property Item(Key As TKey) As TValue
			Get
				Return MyBase.Item(Key)
			End Get
			Set(value As TValue)
				' A missing key goes through Add so it also gets a position. An existing key is
				' written through the base indexer and keeps its position.
				If MyBase.ContainsKey(Key) = False Then
					Add(Key, value)
				Else
					MyBase.Item(Key) = value
				End If
			End Set
		End Property
		''' <summary>
		''' Returns a Value using its Index
		''' </summary>
		Default Public Overloads Property Item(index As Integer) As TValue
			Get
				If _Sorted Then
					' ElementAt walks the sorted list from the start, so each positional access
					' takes time that grows with the number of entries.
					Return Me(_SortedKeyCollection.ElementAt(index).Value)
				Else
					Return Me(_KeyCollection(index))
				End If
			End Get
			Set(value As TValue)
				If _Sorted Then
					Me(_SortedKeyCollection.ElementAt(index).Value) = value
				Else
					Me(_KeyCollection(index)) = value
				End If
			End Set
		End Property

	End Class

End Module
