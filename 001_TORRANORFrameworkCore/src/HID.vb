''' <summary>
''' A dash-separated hierarchy key. Level 0 is the first part, and a leading "@" marks a
''' template.
''' </summary>
Public Class HID
	Public Const Delimiter = "-"
	Public Const TemplatePrefix As String = "@"
	Private m_HID As String

	Public Property Value As String
		Get
			Return Me.m_HID
		End Get
		Set(value As String)
			Me.m_HID = value
		End Set
	End Property

	Public Sub New(HID As String)
		Me.m_HID = HID
	End Sub

	Public Overrides Function ToString() As String
		Return Me.m_HID
	End Function

	''' <summary>
	''' returns a zell index based level of the current hid
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Level() As Integer
		Get
			' The level is the number of delimiters, so "A-B-C" is 2. Nothing or empty gives
			' -1. A delimiter at index 0 stops the count, so "-A" is 0.
			If m_HID = String.Empty Then Return -1
			Dim s = 0
			Dim delimiterIndex = m_HID.IndexOf(Delimiter)
			While delimiterIndex > 0
				delimiterIndex = m_HID.IndexOf(Delimiter, delimiterIndex + 1)
				s += 1
			End While
			Return s
		End Get
	End Property

	Public ReadOnly Property Parent() As HID
		Get
			' Top-level keys have no parent and return Nothing.
			Dim val As String = GetHIDParent(Me.m_HID)
			If val = String.Empty Then
				Return Nothing
			End If
			Return CType(val, HID)
		End Get
       End Property

       ''' <summary>
       ''' Climbs until the level is at most Intend, so "A-B-C" with 0 gives "A". With Intend below
       ''' 0 the climb passes the root and throws NullReferenceException.
       ''' </summary>
       Public ReadOnly Property Parent(Intend As Integer) As HID
           Get
               If Level <= Intend Then
                   Return Me
               End If
               Return Me.Parent.Parent(Intend)
           End Get
       End Property

       ''' <summary>
       ''' The RKVI area version the key stands in: its ancestor at level 1, so
       ''' "RKVI-V00007-A-B" gives "RKVI-V00007". A key above that level gives an empty key.
       ''' </summary>
       Public ReadOnly Property Version As HID
           Get
               If Level < 1 Then Return New HID(String.Empty)
               Return Parent(1)
           End Get
       End Property

       ''' <summary>
       ''' The last segment: "A-B-C" gives "C".
       ''' </summary>
       Public ReadOnly Property Part As String
           Get
               Return HID.GetHIDPart(Me.m_HID, Level)
           End Get
       End Property

	Public ReadOnly Property IsTemplate As Boolean
		Get
			Return Me.m_HID.StartsWith(TemplatePrefix)
		End Get
	End Property

	''' <summary>
	''' Compares the string values, and neither side may be Nothing. Equals and GetHashCode are
	''' not overridden, so collections still compare HID instances by reference.
	''' </summary>
	Public Shared Operator =(par1 As HID, par2 As HID) As Boolean
		Return par1.Value = par2.Value
	End Operator

	Public Shared Operator <>(par1 As HID, par2 As HID) As Boolean
		Return par1.Value <> par2.Value
	End Operator

	''' <summary>
	''' implizites Casting von String in eine HID Instanz
	''' </summary>
	''' <param name="Value"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Widening Operator CType(ByVal Value As String) As HID
		Return New HID(Value)
	End Operator

	''' <summary>
	''' Explizites Casting von einer HID Instanz in einen String
	''' </summary>
	''' <param name="value"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Narrowing Operator CType(ByVal value As HID) As String
		If value Is Nothing Then
			Return ""
		Else
			Return value.ToString
		End If
	End Operator

	Public Shared Function Combine(ParamArray parts As String()) As HID
		' Combine("A", "B", "C") gives "A-B-C".
		If parts.Length < 2 Then
			Throw New System.ArgumentException("minimun 2 parts required.")
		End If
		Dim m_HID = parts(0)
		For i As Integer = 1 To parts.Length - 1
			m_HID &= "-" & parts(i)
		Next
		Return New HID(m_HID)
       End Function

       Public Shared Function GetHIDParent(HID As String) As String
           ' Returns "" when there is no delimiter or the key starts with one; "A-B-C" gives
           ' "A-B".
           If HID.IndexOf(Delimiter) <= 0 Then Return String.Empty
           Return HID.Substring(0, InStrRev(HID, "-") - 1)
       End Function

       ''' <summary>
       ''' Keeps levels 0 to parentLevel, so "A-B-C" with 1 gives "A-B". A level past the last part
       ''' returns "".
       ''' </summary>
       Public Shared Function GetHIDParent(HID As String, parentLevel As Integer) As String
           If HID.IndexOf(Delimiter) <= 0 Then Return String.Empty
           Dim tmp = HID.Split(CType(Delimiter, Char))
           If tmp.Length > parentLevel Then
               Dim parts(parentLevel) As String
               Array.Copy(tmp, parts, parts.Length)
               Return Join(parts, "-")
           Else
               Return String.Empty
           End If
       End Function

       ''' <summary>
       ''' Get the hid part of the given level from a fully qualified HID
       ''' </summary>
       ''' <param name="HID"></param>
       ''' <param name="Level"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function GetHIDPart(HID As String, Level As Integer) As String
           Dim tmp = HID.Split(CType(Delimiter, Char))
           If tmp.Length > Level Then
               Return tmp(Level)
           Else
               Return String.Empty
           End If
       End Function

       ''' <summary>
       ''' Get the hid part of the given level range from a fully qualified HID
       ''' </summary>
       ''' <param name="HID"></param>
       ''' <param name="fromLevel"></param>
       ''' <param name="toLevel"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function GetHIDPart(HID As String, fromLevel As Integer, toLevel As Integer) As String
           ' The range is inclusive: "A-B-C-D" from 1 to 2 gives "B-C". Combining with "" adds a
           ' leading delimiter, which is trimmed at the end.
           Dim tmp = HID.Split(CType(Delimiter, Char))
           If tmp.Length > toLevel Then
               Dim result = ""
               For i = fromLevel To toLevel
                   result = CStr(Combine(result, tmp(i)))
               Next
               Return result.TrimStart("-")
           Else
               Return String.Empty
           End If
       End Function

       ''' <summary>
       ''' Get the HID from a generated Guid string
       ''' </summary>
       ''' <param name="delimiter"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function NewHIDGuid(delimiter As String) As HID
           Return NewHIDGuid(String.Empty, delimiter)
       End Function

       ''' <summary>
       ''' Get the HID from a generated Guid string
       ''' </summary>
       ''' <param name="delimiter"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function NewHIDGuid(rootHid As String, delimiter As String) As HID
           ' With "-" the five Guid groups become five levels; with "" the Guid is one
           ' 32-character part.
           Dim tmp As String = System.Guid.NewGuid.ToString().Replace("-", delimiter)
           If rootHid <> String.Empty Then Return CStr(Combine(rootHid, tmp))

           Return tmp
       End Function

       ''' <summary>
       ''' Changes this instance and also returns a new HID with the same value. A numeric last
       ''' part keeps its width: "A-009" gives "A-010", and "A-99" wraps to "A-00".
       ''' </summary>
       Public Function Increment() As HID
           Dim tmp = m_HID.Split(CType(Delimiter, Char))

           If Not tmp Is Nothing AndAlso tmp.Length > 0 Then
               Dim part = tmp(tmp.Length - 1)
               Dim lenPart = part.Length

               If IsNumeric(part) Then
                   part = Right(New String("0", lenPart) & (CInt(part) + 1).ToString(), lenPart)
               Else
                   ' Drops leading characters until the rest is numeric, then increments that
                   ' tail: "R07" becomes "R08" and "R09" becomes "R10". A part with no trailing
                   ' digits stays unchanged.
                   Dim prefix = part
                   Dim tailLength = 0
                   While prefix.Length > 0
                       prefix = prefix.Substring(1)
                       If IsNumeric(prefix) Then
                           tailLength = prefix.Length
                           prefix = Right(New String("0", prefix.Length) & (CInt(prefix) + 1).ToString(), Math.Max(tailLength, (CInt(prefix) + 1).ToString.Length))
                           Exit While
                       End If
                   End While
                   part = part.Substring(0, part.Length - tailLength) & prefix
               End If

               tmp(tmp.Length - 1) = part
               m_HID = Join(tmp, Delimiter)
           End If

           Return m_HID
       End Function

   End Class
