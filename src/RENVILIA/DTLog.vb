' Writes text to a log file through a stream writer, flushing after every call so that text
' reaches the file at once. Each constructor opens the file in append or create mode and writes a
' timestamp line; Close releases both streams, after which any write fails.
Option Explicit On

Namespace RENVILIA
	Friend Class DTLog

		Private FS As System.IO.FileStream, SW As System.IO.StreamWriter

		Friend Sub New(ByVal bAppend As Boolean)
			If bAppend Then
				FS = New System.IO.FileStream("D:\jdoe\tmp\PRISMLog.txt", System.IO.FileMode.Append)
			Else
				FS = New System.IO.FileStream("D:\jdoe\tmp\PRISMLog.txt", System.IO.FileMode.Create)
			End If
			SW = New System.IO.StreamWriter(FS)
			SW.WriteLine("Log created: " & Now()) : SW.Flush()
		End Sub

		Friend Sub New(ByVal sDir As String, ByVal sName As String, ByVal bAppend As Boolean)
			If bAppend Then
				FS = New System.IO.FileStream(sDir & "\" & sName, System.IO.FileMode.Append)
			Else
				FS = New System.IO.FileStream(sDir & "\" & sName, System.IO.FileMode.Create)
			End If
			SW = New System.IO.StreamWriter(FS)
			SW.WriteLine("Log created: " & Now()) : SW.Flush()
		End Sub

		Friend Sub WriteLine(ByVal s As String)
			SW.WriteLine(s) : SW.Flush()
		End Sub

		Friend Sub Write(ByVal s As String)
			SW.Write(s) : SW.Flush()
		End Sub

		''' <summary>
		''' Rank 1 writes one element per line; rank 2 writes one comma-separated row per line, with
		''' the last column added after the inner loop while j equals the last column index, so a 2
		''' by 3 array gives two lines like "a, b, c". Other ranks write nothing.
		''' </summary>
		Friend Sub WriteArray(ByVal Data As Array)
			Dim i As Integer, j As Integer, s As String
			If Data.Rank = 1 Then
				For i = 0 To Data.GetUpperBound(0)
					SW.WriteLine(Data(i))
				Next
			ElseIf Data.Rank = 2 Then
				s = ""
				For i = 0 To Data.GetUpperBound(0)
					s = ""
					For j = 0 To Data.GetUpperBound(1) - 1
						s = s & Data(i, j) & ", "
					Next
					s = s & Data(i, j)
					SW.WriteLine(s)
				Next
			End If
			SW.Flush()
		End Sub

		Friend Sub Close()
			SW.Close() : SW = Nothing
			FS.Close() : FS = Nothing
		End Sub

	End Class
End Namespace
