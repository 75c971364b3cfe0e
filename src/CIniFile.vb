Imports System.Text
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO

'-------------------------------------------------------------------------------
' INIファイル操作クラス
'-------------------------------------------------------------------------------
Public Class CIniFile

    '########################################################################################################
#Region " ●構造体 "
    ''' <summary>
    ''' Holds the only piece of per-instance state, the settings file path, which every read and
    ''' write passes to the profile API.
    ''' </summary>
    Private Structure TData
        Public strINIFilePath As String
    End Structure
#End Region

    '########################################################################################################
#Region " ●Win32 API "
    ''' <summary>
    ''' INIファイルから値を取得します
    ''' </summary>
    ''' <param name="lpAppName">[in] セクション名</param>
    ''' <param name="lpKeyName">[in] キー名</param>
    ''' <param name="lpDefault">[in] デフォルト値</param>
    ''' <param name="lpReturnedString">[out] データ</param>
    ''' <param name="nSize">[in] データサイズ</param>
    ''' <param name="lpFileName">[in] INIファイルパス</param>
    ''' <returns>成功：0以外、失敗：0</returns>
    ''' <remarks></remarks>
    <DllImport("KERNEL32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetPrivateProfileString(ByVal lpAppName As String,
                                            ByVal lpKeyName As String,
                                            ByVal lpDefault As String,
                                            ByVal lpReturnedString As StringBuilder,
                                            ByVal nSize As Integer,
                                            ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' INIファイルへ値を書き込みます
    ''' </summary>
    ''' <param name="lpAppName">[in] セクション</param>
    ''' <param name="lpKeyName">[in] キー名</param>
    ''' <param name="lpString">[in] 書き込む値</param>
    ''' <param name="lpFileName">[in] iniファイルパス</param>
    ''' <returns>書き込み失敗時0を返す。それ以外なら0以外を返す</returns>
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" _
                                Alias "WritePrivateProfileString" _
                                (ByVal lpAppName As String, _
                                 ByVal lpKeyName As String, _
                                 ByVal lpString As String, _
                                 ByVal lpFileName As String) As Integer
#End Region

    '########################################################################################################
#Region " ●内部変数 "

    ''' <summary>ファイルデータ</summary>
    Private mData As TData
#End Region

    '########################################################################################################
#Region " ●プロパティ "

    ''' <summary>
    ''' INIファイルパスを取得
    ''' </summary>
    ''' <returns>INIファイルパス</returns>
    Property INIFilePath() As String
        Get
            Return mData.strINIFilePath
        End Get

        ''' <summary>
        ''' INIファイルパスを設定
        ''' </summary>
        ''' <param name="value">[in] INIファイルパス</param>
        ''' <remarks></remarks>
        Set(ByVal value As String)
            ' The value is stored as given, not made absolute as the constructor does. A bare file
            ' name is looked up by the profile API in the Windows folder, not the working
            ' directory.
            mData.strINIFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' iniファイルのフォルダを返す（iniファイルが置かれているフォルダ）
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property FolderPath() As String
        Get
            Return Path.GetDirectoryName(mData.strINIFilePath)
        End Get
    End Property

#End Region

    '########################################################################################################
#Region " ●メソッド "
    ''' <summary>
    ''' 指定されたセクションのキーに該当する文字列を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <param name="buffSize">[in] バッファサイズ</param>
    ''' <returns>キー文字列</returns>
    ''' <remarks></remarks>
    Private Function GetINIString(ByVal sectionName As String,
                                  ByVal keyName As String,
                                  ByVal defaultValue As String,
                                  Optional ByVal buffSize As Integer = 256) As String
        ' The size passed to the API is the builder's own capacity, so the API never writes past
        ' it. Longer values come back cut to buffSize - 1 characters.
        Dim lpReturnedString As StringBuilder = New StringBuilder()
        lpReturnedString.Capacity = buffSize

        GetPrivateProfileString(sectionName,
                                keyName,
                                defaultValue,
                                lpReturnedString,
                                lpReturnedString.Capacity,
                                mData.strINIFilePath)

        ' When the key or file is missing, the API copies defaultValue into the buffer, so the
        ' default comes back as the result.
        Return lpReturnedString.ToString()
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する文字列を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <returns>キー文字列</returns>
    ''' <remarks></remarks>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String) As String
        Return GetINIString(sectionName, keyName, "")
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する文字列を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <param name="buffSize">[in] バッファサイズ</param>
    ''' <returns>キー文字列</returns>
    ''' <remarks></remarks>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As String, Optional ByVal buffSize As Integer = 256) As String
        Return GetINIString(sectionName, keyName, defaultValue, buffSize)
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する数値を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キー数値</returns>
    ''' <remarks></remarks>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Integer) As Integer
        ' The default goes through the same parsing as a stored value. Text that is not numeric
        ' keeps only its leading number, so "12px" gives 12 and "abc" gives 0. CInt rounds to
        ' even, so "2.5" gives 2.
        Dim rd As String = GetINIString(sectionName, keyName, CStr(defaultValue))

        Try
            If IsNumeric(rd) Then
                Return CInt(rd)
            Else
                Return CInt(Val(rd))
            End If
        Catch ex As Exception
            ' An overflow such as "3000000000" lands here and returns 0, not defaultValue.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する数値を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キー数値</returns>
    ''' <remarks></remarks>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Single) As Single
        ' ToString, IsNumeric and CSng all follow the current culture, while Val reads only "." as
        ' the decimal point. For example, "1.5kg" gives 1.5 through Val.
        Dim rd As String = GetINIString(sectionName, keyName, defaultValue.ToString)

        Try
            If IsNumeric(rd) Then
                Return CSng(rd)
            Else
                Return CSng(Val(rd))
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する数値を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キー数値</returns>
    ''' <remarks></remarks>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Double) As Double
        Dim rd As String = GetINIString(sectionName, keyName, defaultValue.ToString)

        Try
            If IsNumeric(rd) Then
                Return CDbl(rd)
            Else
                Return CDbl(Val(rd))
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する数値を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キー数値</returns>
    ''' <remarks></remarks>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Decimal) As Decimal
        Dim rd As String = GetINIString(sectionName, keyName, defaultValue.ToString)

        ' Unlike the Integer, Single and Double overloads, there is no Try here, so an overflow
        ' reaches the caller.
        Return If(IsNumeric(rd), CDec(rd), CDec(Val(rd)))
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当する真偽値を取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キー真偽値</returns>
    Public Function GetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As Boolean) As Boolean
        Dim rd As String = GetINIString(sectionName, keyName, defaultValue.ToString)

        ' Only the first character is checked, ignoring case, so "-1", "yes" and "True" all read
        ' as True; "O" reads as True for "On" and "OK", but not for "Off". An empty value reads as
        ' False.
        Select Case UCase(Left(rd, 1))
            Case "O"
                Return (UCase(Left(rd, 2)) <> "OF")
            Case "T", "Y", "G", "1", "-"
                Return True
            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに該当するフォルダパスを取得します(ver 1.0.9)
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キーフォルダパス</returns>
    Public Function GetINIFolderPath_Old(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As String, Optional ByVal makeFolder As Boolean = True, Optional ByVal buffSize As Integer = 256) As String
        Dim inData As String = GetINIString(sectionName, keyName, defaultValue, buffSize)

        If inData = "" Then
            Return ""
        Else
            ' A relative value is resolved against the current working directory, while
            ' GetINIFolderPath resolves it against the application folder.
            Dim p As String = System.IO.Path.GetFullPath(inData)

            If makeFolder Then
                If Dir(p, FileAttribute.Directory) = "" Then
                    MkDir(p)
                End If
            End If

            Return p
        End If

    End Function


    ''' <summary>
    ''' 指定されたセクションのキーに該当するフォルダパスを取得します
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <returns>キーフォルダパス</returns>
    Public Function GetINIFolderPath(ByVal sectionName As String, ByVal keyName As String,
                                     ByVal defaultValue As String, Optional ByVal makeFolder As Boolean = True,
                                     Optional ByVal buffSize As Integer = 256) As String

        Dim inData As String = GetINIString(sectionName, keyName, defaultValue, buffSize)


        If inData = "" Then
            Return ""
        Else
            ' A relative value is taken from the application folder, so "data" under "C:\App" is
            ' "C:\App\data". An absolute value replaces the base entirely.
            Dim path As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(My.Application.Info.DirectoryPath, inData))


            If makeFolder Then
                If Not My.Computer.FileSystem.DirectoryExists(path) Then
                    ' This creates every missing level of the path, not just the last one.
                    My.Computer.FileSystem.CreateDirectory(path)
                End If
            End If

            Return path
        End If

    End Function
    ''' <summary>
    ''' 指定されたセクションのキーに該当するファイルパスを取得します(ver 1.1.0)
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultValue">[in] デフォルト値</param>
    ''' <param name="createDirectory"></param>
    ''' <param name="buffSize">[in] (optional)</param>
    ''' <returns>キーフォルダパス</returns>
    Public Function GetINIFilePath(ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As String, Optional ByVal createDirectory As Boolean = True, Optional ByVal buffSize As Integer = 256) As String
        Dim inData As String = GetINIString(sectionName, keyName, defaultValue, buffSize)

        If inData = "" Then
            Return ""
        Else
            ' Resolved the same way as GetINIFolderPath. Only the parent folder is ever created,
            ' never the file itself.
            Dim dataPath = Path.GetFullPath(Path.Combine(My.Application.Info.DirectoryPath, inData))
            Dim dataPathDir = Path.GetDirectoryName(dataPath)

            ' フォルダーがなければ作成します
            If Not My.Computer.FileSystem.DirectoryExists(dataPathDir) Then

                ' When createDirectory is False, the path is still returned even if its folder
                ' does not exist.
                If createDirectory Then
                    My.Computer.FileSystem.CreateDirectory(dataPathDir)
                End If
            End If

            Return dataPath
        End If
    End Function


    ''' <summary>
    ''' 指定されたセクションのキーに該当する色を取得します(ver 1.1.0)
    ''' iniweb.ver002 で対応
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="defaultColor">[in] デフォルト値</param>
    ''' <returns>キーフォルダパス</returns>
    Public Function GetINIColor(ByVal sectionName As String, ByVal keyName As String, ByVal defaultColor As Color) As Color
        Try
            ' An empty default lets a missing key be told apart and mapped to defaultColor.
            Dim inData = GetINIString(sectionName, keyName, "")
            Dim w As Integer
            If inData = "" Then
                Return defaultColor
            End If
            If Integer.TryParse(inData, w) Then ' 数値の場合 255 形式
                ' The integer is read as ARGB, so "255" has alpha 0 and is a fully transparent
                ' blue. An opaque colour needs the alpha byte, as in -16776961.
                Return Color.FromArgb(w)
            ElseIf UCase(Left(inData, 2)) = "&H" OrElse
              LCase(Left(inData, 2)) = "0x" Then ' "&H" or "0x" 始まりの場合 0EC80A 形式
                ' Exactly six hex digits are taken after the prefix. A shorter value throws and
                ' falls to defaultColor, and extra characters are ignored.
                Dim hexcolor As String = inData.Substring(2, 6)
                w = Convert.ToInt32(hexcolor, 16)
                ' FromWin32 reads the digits as BBGGRR, so "&H0000FF" is red.
                Return ColorTranslator.FromWin32(w)
            ElseIf InStr(inData, ",") >= 1 Then ' RGB形式 64,128,255 形式
                Dim rgb() As String
                Dim r, g, b As Byte
                rgb = inData.Split(","c)
                If rgb.Length >= 3 Then
                    ' CByte throws on text or on values outside 0 to 255, giving defaultColor.
                    ' Fractions round, so "12.6" becomes 13, and fields after the third are
                    ' ignored.
                    r = CByte(rgb(0))
                    g = CByte(rgb(1))
                    b = CByte(rgb(2))
                    Return Color.FromArgb(r, g, b)
                Else
                    Return defaultColor
                End If
            ElseIf [Enum].IsDefined(GetType(KnownColor), inData) Then
                Return ColorTranslator.FromHtml(inData)
            Else
                Return defaultColor
            End If
        Catch ex As Exception
            Return defaultColor
        End Try
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに文字列を書き込みます
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="writeValue">[in] 書き込む文字列</param>
    ''' <returns>書き込み成功：True、失敗：False</returns>
    Private Function SetINIString(ByVal sectionName As String, ByVal keyName As String, ByVal writeValue As String) As Boolean
        Dim rtn As Integer

        ' The API creates the file, section and key when they are missing. A Nothing value deletes
        ' the key.
        rtn = WritePrivateProfileString(sectionName, keyName, writeValue, mData.strINIFilePath)

        If rtn <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに文字列を書き込みます
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="writeValue">[in] 書き込む文字列</param>
    ''' <returns>書き込み成功：True、失敗：False</returns>
    Public Function SetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal writeValue As String) As Boolean
        Return SetINIString(sectionName, keyName, writeValue)
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに数値を書き込みます
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="writeValue">[in] 書き込む数値</param>
    ''' <returns>書き込み成功：True、失敗：False</returns>
    Public Function SetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal writeValue As Integer) As Boolean
        Return SetINIString(sectionName, keyName, writeValue.ToString)
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに数値を書き込みます
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="writeValue">[in] 書き込む数値</param>
    ''' <returns>書き込み成功：True、失敗：False</returns>
    Public Function SetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal writeValue As Double) As Boolean
        ' ToString writes in the current culture's format, matching the culture-aware CDbl used
        ' when reading back.
        Return SetINIString(sectionName, keyName, writeValue.ToString)
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに数値を書き込みます
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="writeValue">[in] 書き込む数値</param>
    ''' <returns>書き込み成功：True、失敗：False</returns>
    Public Function SetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal writeValue As Decimal) As Boolean
        Return SetINIString(sectionName, keyName, writeValue.ToString)
    End Function

    ''' <summary>
    ''' 指定されたセクションのキーに数値を書き込みます
    ''' </summary>
    ''' <param name="sectionName">[in] セクション名</param>
    ''' <param name="keyName">[in] キー名</param>
    ''' <param name="writeValue">[in] 書き込む数値</param>
    ''' <returns>書き込み成功：True、失敗：False</returns>
    Public Function SetINIValue(ByVal sectionName As String, ByVal keyName As String, ByVal writeValue As Boolean) As Boolean
        ' This writes "True" or "False", whose first letters map back correctly through the
        ' Boolean reader.
        Return SetINIString(sectionName, keyName, writeValue.ToString)
    End Function

#End Region

    ''' <summary>
    ''' An empty argument selects "&lt;application folder&gt;\&lt;application title&gt;.ini". A
    ''' relative argument is fixed to a full path now, so later changes of the working directory do
    ''' not move the file.
    ''' </summary>
    Public Sub New(Optional ByVal iniFilePath As String = "")
        Dim fullPath As String
        If iniFilePath.Length = 0 Then
            fullPath = My.Application.Info.DirectoryPath & "\" &
                       My.Application.Info.Title & ".ini"
        Else
            fullPath = Path.GetFullPath(iniFilePath)
        End If

        mData.strINIFilePath = fullPath
    End Sub

End Class
