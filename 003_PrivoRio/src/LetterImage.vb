' Builds and caches initial-letter avatars: squares with white initials on a colour picked from a
' twelve-entry palette by user id. The cache file name encodes the id, the initials and the
' palette index, and the drawing methods read the letters and colour back from that name. Names
' must therefore come from GetLetterImageName. Lookups return an existing file from the temporary
' letter folder or draw the missing one. Other methods delete cached files, replace them with
' profile photos, or wipe the folder. Init must run first to fill the palette.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports OM
Imports OM.Common

Public Class LetterImage
	''' <summary>
	''' Twelve slots (0 to 11) of HTML hex colours, which stay Nothing until Init runs.
	''' </summary>
	Private Shared _userLetterColor(11) As String

	Public Shared Sub Init()
		CreateUserColorarray()
	End Sub

	Private Shared Sub CreateUserColorarray()
		_userLetterColor(0) = "#AB47BC"
		_userLetterColor(1) = "#689F38"
		_userLetterColor(2) = "#00897B"
		_userLetterColor(3) = "#5D4037"
		_userLetterColor(4) = "#F4511E"
		_userLetterColor(5) = "#78909C"
		_userLetterColor(6) = "#E91E63"
		_userLetterColor(7) = "#EF6C00"
		_userLetterColor(8) = "#9C27B0"
		_userLetterColor(9) = "#3F51B5"
		_userLetterColor(10) = "#0097A7"
		_userLetterColor(11) = "#039BE5"
	End Sub

	''' <summary>
	''' For id 25 and "john smith", 25 Mod 12 is 1, giving "UP25_JS_1.png", or "UP25_JS_1_B.png"
	''' when isBig. Underscores separate the fields the drawing methods split on. Exceptions are
	''' swallowed unlogged and Nothing is returned.
	''' </summary>
	Public Shared Function GetLetterImageName(userID As Long, name As String, Optional isBig As Boolean = False) As String
		Try
			Dim letter As String = GetLetterName(name)
			Dim imageName As String = String.Format("UP{0}_{1}_{2}{3}.png", userID, letter, userID Mod _userLetterColor.Length, IIf(isBig, "_B", ""))
			Return imageName
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' Drops any folder and extension and appends "_B", so "UP25_JS_1.png" becomes
	''' "UP25_JS_1_B.png", matching the isBig name.
	''' </summary>
	Public Shared Function GetBigImageName(letterName As String) As String
		Try
			Dim imageName As String = String.Format("{0}_B.png", System.IO.Path.GetFileNameWithoutExtension(letterName))
			Return imageName
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Function

	''' <summary>
	''' Turning underscores into spaces keeps the initials from adding fields to the image file
	''' name. A null name is logged and yields Nothing, while an empty one yields "".
	''' </summary>
	Public Shared Function GetLetterName(name As String) As String
		Try
			' The first letter comes from the name after separators and quotes are removed.
			Dim userName As String = name.Replace("-", " ").Replace("_", " ").Replace(ControlChars.Quote, "").Replace("'", "").Trim()
			Dim letter As String = Left(userName, 1).ToUpper()
			' "mary-ann o'neil" becomes "mary ann oneil" and gives "MA". Only the first two words
			' count, and after a double space letters(1) is empty, so one letter results.
			Dim letters() As String = userName.Split(" ")
			If letters.Length > 1 Then
				Dim secondLetter As String = Left(letters(1).Trim(), 1).ToUpper()
				letter &= secondLetter
			End If
			Return letter
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Function

	''' <summary>
	''' Uses the same modulo as GetLetterImageName, so this colour matches the one drawn into that
	''' user's avatar file.
	''' </summary>
	Public Shared Function GetUserLetterColor(userID As Long) As String
		Try
			'userid mod 12
			Return _userLetterColor(userID Mod _userLetterColor.Length)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Function
	''' <summary>
	''' Deletes the small file and its "_B" companion. Exceptions are ignored without logging.
	''' </summary>
	Public Shared Sub DeleteLetterImage(letterKey As String)
		Try
			If String.IsNullOrEmpty(letterKey) Then Return
			Dim smallFilePath As String = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterKey)
			Dim bigFilePath As String = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, GetBigImageName(letterKey))
			Func.DeleteFile(smallFilePath)
			Func.DeleteFile(bigFilePath)
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Takes the letters from field 1 and the palette index from field 2 of the underscore-split
	''' name. It fills a 38 by 38 square and draws bold 11-point text centred horizontally from y =
	''' 10, then always saves the file. The caller must dispose the returned bitmap. A name lacking
	''' three fields, or any other failure, is logged and returns Nothing.
	''' </summary>
	Private Shared Function CreateLetterImage(letterPath As String) As Bitmap
		Try
			Dim letterParams As String() = System.IO.Path.GetFileNameWithoutExtension(letterPath).Split("_")
			Dim fontSize As Integer = 11
			Dim paddingTop As Integer = 3
			Dim letter As String = letterParams(1)
			Dim stringFormat As New StringFormat()
			stringFormat.Alignment = StringAlignment.Center

			paddingTop = 10
			Dim bmp As New Bitmap(38, 38)

			Using font As New Font("Arial", fontSize, FontStyle.Bold)
				Using g As Graphics = Graphics.FromImage(bmp)
					Using b As Brush = New SolidBrush(ColorTranslator.FromHtml(_userLetterColor(CInt(letterParams(2)))))
						Using letterBrush As Brush = New SolidBrush(Color.White)
							Dim textArea As New Rectangle(0, paddingTop, 38, 38)
							g.FillRectangle(b, 0, 0, 38, 38)
							g.DrawString(letter.ToUpper(), font, letterBrush, textArea, stringFormat)
						End Using
					End Using
				End Using
			End Using

			bmp.Save(letterPath)
			stringFormat.Dispose()
			Return bmp
		Catch ex As Exception
			Func.LogData(ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Draws on a PROFILE_SIZE square in 72-point for one letter or 42-point for two. The file is
	''' written only when saveImage is True.
	''' </summary>
	Public Shared Function CreateBigLetterImage(letterPath As String, Optional saveImage As Boolean = False) As Bitmap
		Try
			Dim letterParams As String() = System.IO.Path.GetFileNameWithoutExtension(letterPath).Split("_")
			Dim letter As String = letterParams(1)
			Dim fontSize As Integer = 72
			Dim stringFormat As New StringFormat()
			stringFormat.Alignment = StringAlignment.Center

			If letter.Length > 1 Then fontSize = 42

			Dim bmp As New Bitmap(PROFILE_SIZE, PROFILE_SIZE)

			Using font As New Font("Arial", fontSize)
				Using g As Graphics = Graphics.FromImage(bmp)
					Using b As Brush = New SolidBrush(ColorTranslator.FromHtml(_userLetterColor(CInt(letterParams(2)))))
						Using letterBrush As Brush = New SolidBrush(Color.White)
							' Starting half a font height above the middle centres the single text
							' line vertically.
							Dim textArea As New Rectangle(0, CInt(PROFILE_SIZE / 2 - font.Height / 2), PROFILE_SIZE, PROFILE_SIZE)
							g.FillRectangle(b, 0, 0, PROFILE_SIZE, PROFILE_SIZE)
							g.DrawString(letter.ToUpper(), font, letterBrush, textArea, stringFormat)
						End Using
					End Using
				End Using
			End Using

			If saveImage Then bmp.Save(letterPath)
			stringFormat.Dispose()
			Return bmp
		Catch ex As Exception
			Func.LogData(ex)
			Return Nothing
		End Try
	End Function

    ''' <summary>
    ''' With no known user and no display name, returns the Male_online resource. A known user's
    ''' name overrides displayName, and a missing PhotoLetterKey is generated and cached for the
    ''' small size. The big name is always rebuilt from id and name. The file is loaded if present,
    ''' otherwise drawn and saved. The image returned belongs to the caller.
    ''' </summary>
    Public Shared Function GetUserImage(userID As Integer, Optional isBig As Boolean = False, Optional displayName As String = "") As Image
        Try
            Dim user As LUser = UserCollection.GetUser(userID)
            Dim letterPhotoName As String = ""
            If Not user Is Nothing OrElse Not String.IsNullOrEmpty(displayName) Then
                If Not user Is Nothing Then
                    letterPhotoName = user.PhotoLetterKey
                    displayName = user.Name
                End If
                If String.IsNullOrEmpty(letterPhotoName) Then
                    letterPhotoName = GetLetterImageName(userID, displayName, False)
                    If Not user Is Nothing Then user.PhotoLetterKey = letterPhotoName
                End If
                If isBig Then
                    letterPhotoName = GetLetterImageName(userID, displayName, isBig)
                End If
                Dim path As String = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterPhotoName)
                Dim img As Bitmap
                If System.IO.File.Exists(path) Then
                    img = CType(Common.ImageFromFile(path, False, True), Bitmap)
                Else
                    If isBig Then
                        img = CreateBigLetterImage(path, True)
                    Else
                        img = CreateLetterImage(path)
                    End If
                End If
                Return img
            End If
            Return My.Resources.Male_online
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function
	''' <summary>
	''' Returns a path, and only for users in UserCollection; otherwise Nothing. Only small names
	''' are cached, so PhotoLetterKey keeps naming the small file from which the "_B" name is
	''' derived.
	''' </summary>
	Public Shared Function GetUserImagePath(userID As Integer, Optional isBig As Boolean = False) As String
		Try
			Dim user As LUser = UserCollection.GetUser(userID)
			If Not user Is Nothing Then
                Dim letterPhotoName As String = user.PhotoLetterKey
				If String.IsNullOrEmpty(letterPhotoName) Then
                    letterPhotoName = GetLetterImageName(userID, user.Name, isBig)
                    If Not isBig Then
                        user.PhotoLetterKey = letterPhotoName
                    End If
                End If
                Dim userImage As String
                If isBig Then
                    letterPhotoName = GetLetterImageName(userID, user.Name, isBig)
                    userImage = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterPhotoName)
                    If Not System.IO.File.Exists(userImage) Then
                        ' The bitmap is disposed at once because only the saved file is needed.
                        Using bigBmp As Bitmap = CreateBigLetterImage(userImage, True)
                        End Using
                    End If
                Else
                    userImage = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterPhotoName)
                    If Not System.IO.File.Exists(userImage) Then CreateLetterImage(userImage)
                End If
                Return userImage
            End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Function

    ''' <summary>
    ''' Id 0 gives every name-only avatar colour 0 and names like "UP0_JS_0.png", so people with the
    ''' same initials share one file.
    ''' </summary>
    Public Shared Function GetUserImagePathByName(displayName As String, Optional isBig As Boolean = False) As String
        Try
            Dim letterPhotoName As String = GetLetterImageName(0, displayName, isBig)
            Dim userImage As String = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterPhotoName)
            If Not System.IO.File.Exists(userImage) Then
                If isBig Then
                    Using bigBmp As Bitmap = CreateBigLetterImage(userImage, True)
                    End Using
                Else
                    Using smallBmp As Bitmap = CreateLetterImage(userImage)
                    End Using
                End If
            End If
            Return userImage
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the old small and "_B" files for letterKey. It then saves the photo from
    ''' PROFILE_SMALL_PATH under the small name and the one from PROFILE_PATH under the big name.
    ''' Lookups resolving to these names then load the photos instead of drawing initials.
    ''' </summary>
    Public Shared Sub CopyProfilePhotosToLetterPath(photoKey As String, letterKey As String)
		Try
            If String.IsNullOrEmpty(photoKey) OrElse String.IsNullOrEmpty(letterKey) Then Return
            Dim lFile As String = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterKey)
            Dim bFile As String = System.IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, String.Format("{0}_B.png", System.IO.Path.GetFileNameWithoutExtension(letterKey)))
            Func.DeleteFile(lFile)
            Func.DeleteFile(bFile)
            Dim sFile As String = System.IO.Path.Combine(PROFILE_SMALL_PATH, photoKey)
            Using img As Image = Common.ImageFromFile(sFile, False, False)
                img.Save(lFile)
            End Using
            Dim pFile As String = System.IO.Path.Combine(PROFILE_PATH, photoKey)
            Using pimg As Image = Common.ImageFromFile(pFile, False, False)
                pimg.Save(bFile)
            End Using
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Every cached avatar is discarded, and lookups redraw missing files on demand.
	''' </summary>
	Public Shared Sub DeleteAndReCreateProfileFolder()
		Try
			'empty temp profile folder
			Func.DeleteDir(TEMP_LETTER_PROFILE_PATH)
			Func.CreateDir(TEMP_LETTER_PROFILE_PATH)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

End Class
