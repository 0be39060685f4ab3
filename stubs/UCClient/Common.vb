' Stand-in for the host's library UCClient: its shared helpers, written from devUC's calls.
Namespace UCClient

    Public Enum ValidationResult
        Allowed
        Invalid
        Number
        ShortNumber
        IsValid
    End Enum

    Public Module Common
        Public gAppDisplayName As String = "UC"

        ''' <summary>Reports an error on standard error.</summary>
        Public Sub DealError(ByVal sText As String)
            Console.Error.WriteLine(sText)
        End Sub

        Public Sub HandleError(ByVal sWhere As String, ByVal oErr As ErrObject)
            DealError(oErr.Description & " @ " & sWhere)
        End Sub

        Public Sub DiagnosticsOutput(ByVal sText As String, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String)
            Trace.WriteLine(sText)
        End Sub

        ''' <summary>A new id in the Guid.ToString form, or with braces.</summary>
        Public Function GetGuid(Optional ByVal bBraces As Boolean = False) As String
            Return Guid.NewGuid.ToString(If(bBraces, "B", "D"))
        End Function

        Public Function IsTrue(ByVal Value As Object) As Boolean
            If Value Is Nothing Then Return False
            If TypeOf Value Is Boolean Then Return CBool(Value)
            Dim s As String = UCase(Trim(CStr(Value)))
            If s = "TRUE" OrElse s = "YES" OrElse s = "Y" OrElse s = "ON" Then Return True
            Return IsNumeric(s) AndAlso Val(s) <> 0
        End Function

        Public Function IsFalse(ByVal Value As Object) As Boolean
            Return Not IsTrue(Value)
        End Function

        ''' <summary>"USER" gives "User"; "Make call" gives "Make Call".</summary>
        Public Function Proper(ByVal sText As String, Optional ByVal bFirstWordOnly As Boolean = False) As String
            If bFirstWordOnly Then Return UCase(Left(sText, 1)) & LCase(Mid(sText, 2))
            Return StrConv(sText, VbStrConv.ProperCase)
        End Function

        Public Function Exist(ByVal sPath As String) As Boolean
            Return IO.File.Exists(sPath) OrElse IO.Directory.Exists(sPath)
        End Function

        Public Function NiceDateTime(ByVal Value As Object, ByVal bLong As Boolean) As String
            If TypeOf Value Is TimeSpan Then Return New Date(CType(Value, TimeSpan).Ticks).ToString(If(bLong, "HH:mm:ss", "HH:mm"))
            Return CDate(Value).ToString(If(bLong, "F", "g"))
        End Function

        ''' <summary>Selects the combo item whose Id is sId.</summary>
        Public Sub SetComboId(ByVal Combo As Windows.Forms.ComboBox, ByVal sId As String)
            For i As Integer = 0 To Combo.Items.Count - 1
                If TypeOf Combo.Items(i) Is dbPacket AndAlso String.Equals(DirectCast(Combo.Items(i), dbPacket).Id, sId, StringComparison.OrdinalIgnoreCase) Then
                    Combo.SelectedIndex = i
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>The dialable characters of a text; with AllowSpace its spaces too.</summary>
        Public Function DigitsOnly(ByVal sText As String, Optional ByVal AllowSpace As Boolean = False) As String
            Return New String(sText.Where(Function(c) InStr("0123456789*#", c) > 0 OrElse (AllowSpace AndAlso c = " "c)).ToArray())
        End Function
    End Module

    Public Class Pictures
        ''' <summary>The image scaled to fit a square of the given size.</summary>
        Public Shared Function GetThumbnailImage(ByVal Photo As Drawing.Image, ByVal iSize As Integer) As Drawing.Image
            Dim f As Double = Math.Min(iSize / Photo.Width, iSize / Photo.Height)
            Return New Drawing.Bitmap(Photo, Math.Max(1, CInt(Photo.Width * f)), Math.Max(1, CInt(Photo.Height * f)))
        End Function
    End Class

    ''' <summary>The host's translation; this stand-in keeps the texts as they are.</summary>
    Public Class Translation
        Public RightToLeft As Windows.Forms.RightToLeft = Windows.Forms.RightToLeft.No

        Public Function Translate(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
            Return Replace(Replace(sText, "%1", sP1), "%2", sP2)
        End Function

        Public Sub TranslateComponent(ByVal Component As Windows.Forms.Control)
            Component.Text = Translate(Component.Text)
            For Each c As Windows.Forms.Control In Component.Controls
                TranslateComponent(c)
            Next
        End Sub

        Public Function TranslateDateTime(ByVal Value As Date, ByVal bDateOnly As Boolean) As String
            Return Value.ToString(If(bDateOnly, "D", "F"))
        End Function

        ''' <summary>Seconds as m:ss, or h:mm:ss from an hour.</summary>
        Public Function TranslateDuration(ByVal iSeconds As Integer, ByVal iStyle As Integer, ByVal bShort As Boolean) As String
            Dim t As TimeSpan = TimeSpan.FromSeconds(iSeconds)
            If t.TotalHours >= 1 Then Return CInt(Math.Floor(t.TotalHours)) & ":" & t.ToString("mm\:ss")
            Return t.Minutes & ":" & t.ToString("ss")
        End Function
    End Class
End Namespace
