Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps the Win32 profile functions. No state is kept, so every call names the file.
''' </summary>
Public Class DORLAFENIniFile

#Region "Windows API Declarations"
    ''' <summary>
    ''' The ANSI entry points are used, so strings are converted to the system code page on the
    ''' way in and out.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" _
    Alias "GetPrivateProfileStringA" _
    (ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, _
     ByVal lpDefault As String, _
     ByVal lpReturnedString As StringBuilder, _
     ByVal nSize As Integer, _
     ByVal lpFileName As String) As Integer

    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" _
    Alias "WritePrivateProfileStringA" _
    (ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, _
     ByVal lpString As String, _
     ByVal lpFileName As String) As Integer

    Private Declare Function GetPrivateProfileInt Lib "kernel32.dll" _
    Alias "GetPrivateProfileIntA" _
    (ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, _
     ByVal nDefault As Integer, _
     ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Same entry point as WritePrivateProfileString, declared with Integer parameters so that
    ''' zero can be passed as a null pointer for the section, key and value.
    ''' </summary>
    Private Declare Function FlushPrivateProfileString Lib "kernel32.dll" _
    Alias "WritePrivateProfileStringA" _
    (ByVal lpApplicationName As Integer, _
     ByVal lpKeyName As Integer, _
     ByVal lpString As Integer, _
     ByVal lpFileName As String) As Integer
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Get Value of a string from a section - key
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <param name="Section">The section of the init file to look in</param>
    ''' <param name="Key">The key or ident to look in the section</param>
    ''' <param name="DefaultValue">A default value in case the key is not found</param>
    ''' <returns>The value from the init file or the default value</returns>
    Public Function GetString(ByVal Filename As String, _
               ByVal Section As String, _
               ByVal Key As String, _
               ByVal DefaultValue As String) As String

        ' Stays empty when the API copies nothing. A missing key still returns DefaultValue,
        ' because the API copies the default and returns its length.
        GetString = ""
        Dim Ret As Integer
        ' Values longer than the 2048-character buffer come back truncated.
        Dim RetValue As New StringBuilder(2048)

        ' Verify if Section has [ or  ]
        ' APIs completes will those characters -
        Section = Section.Replace("[", "-")
        ' Every reader and writer applies the same replacement, so "[Main]" is always stored
        ' and found as "-Main-".
        Section = Section.Replace("]", "-")

        Ret = GetPrivateProfileString(Section, Key, _
             DefaultValue, RetValue, RetValue.Capacity, Filename)

        ' Ret counts the characters copied, not including the terminating null.
        If Ret > 0 Then GetString = Left(RetValue.ToString, Ret)

    End Function

    ''' <summary>
    ''' Get Value of an Integer from a section - key
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <param name="Section">The section of the init file to look in</param>
    ''' <param name="Key">The key or ident to look in the section</param>
    ''' <param name="DefaultValue">A default value in case the key is not found</param>
    ''' <returns>The value from the init file or the default value</returns>
    Public Function GetInteger(ByVal Filename As String, _
               ByVal Section As String, _
               ByVal Key As String, _
               ByVal DefaultValue As Integer) As Integer

        ' Verify if Section has [ or  ]
        ' APIs completes will those characters -
        Section = Section.Replace("[", "-")
        Section = Section.Replace("]", "-")

        GetInteger = GetPrivateProfileInt(Section, Key, _
          DefaultValue, Filename)

    End Function

    ''' <summary>
    ''' Get Value of a Boolean from a section - key
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <param name="Section">The section of the init file to look in</param>
    ''' <param name="Key">The key or ident to look in the section</param>
    ''' <param name="DefaultValue">A default value in case the key is not found</param>
    ''' <returns>The value from the init file or the default value</returns>
    Public Function GetBoolean(ByVal Filename As String, _
               ByVal Section As String, _
               ByVal Key As String, _
               ByVal DefaultValue As Boolean) As Boolean

        ' Verify if Section has [ or  ]
        ' APIs completes will those characters -
        Section = Section.Replace("[", "-")
        Section = Section.Replace("]", "-")

        ' Any nonzero value reads as True. CInt(True) is -1, so a default of True is passed as
        ' -1 and still reads back as True.
        GetBoolean = CBool(GetPrivateProfileInt(Section, Key, _
                     CInt(DefaultValue), Filename))

    End Function

    ''' <summary>
    ''' Writes a string in a section - key
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <param name="Section">The section of the init file to write in</param>
    ''' <param name="Key">The key or ident to write in the section</param>
    ''' <param name="Value">The new string value to write to the init file</param>
    ''' <remarks></remarks>
    Public Sub WriteString(ByVal Filename As String, _
               ByVal Section As String, _
               ByVal Key As String, _
               ByVal Value As String)

        ' Verify if Section has [ or  ]
        ' APIs completes will those characters -
        Section = Section.Replace("[", "-")
        Section = Section.Replace("]", "-")

        ' The API's return value is ignored, so a failed write raises no error.
        WritePrivateProfileString(Section, Key, Value, Filename)

        ' Flushing after each write pushes the cached file to disk so other readers see the
        ' new value.
        Flush(Filename)

    End Sub

    ''' <summary>
    ''' Writes an integer in a section - key
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <param name="Section">The section of the init file to write in</param>
    ''' <param name="Key">The key or ident to write in the section</param>
    ''' <param name="Value">The new integer value to write to the init file</param>
    ''' <remarks></remarks>
    Public Sub WriteInteger(ByVal Filename As String, _
               ByVal Section As String, _
               ByVal Key As String, _
               ByVal Value As Integer)

        ' Verify if Section has [ or  ]
        ' APIs completes will those characters -
        Section = Section.Replace("[", "-")
        ' WriteString repeats this replacement, and applying it again changes nothing.
        Section = Section.Replace("]", "-")

        WriteString(Filename, Section, Key, CStr(Value))
        Flush(Filename)
    End Sub

    ''' <summary>
    ''' Writes a Boolean in a section - key
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <param name="Section">The section of the init file to write in</param>
    ''' <param name="Key">The key or ident to write in the section</param>
    ''' <param name="Value">The new Boolean value to write to the init file</param>
    ''' <remarks></remarks>
    Public Sub WriteBoolean(ByVal Filename As String, _
               ByVal Section As String, _
               ByVal Key As String, _
               ByVal Value As Boolean)

        ' Verify if Section has [ or  ]
        ' APIs completes will those characters -
        Section = Section.Replace("[", "-")
        Section = Section.Replace("]", "-")

        ' True is stored as "1" and False as "0". The profile API reads a value below zero as 0,
        ' so CInt(True), -1, would read back as False.
        WriteString(Filename, Section, Key, _
                CStr(-CInt(Value)))

        Flush(Filename)
    End Sub
#End Region
#Region "Private Functions"

    ''' <summary>
    ''' Flushes the init file
    ''' </summary>
    ''' <param name="Filename">The path and name of the Init file</param>
    ''' <remarks></remarks>
    Private Sub Flush(ByVal Filename As String)

        ' Passing zero for the section, key and value tells the API to flush its cached copy
        ' of the file.
        FlushPrivateProfileString(0, 0, 0, Filename)

    End Sub
#End Region

End Class
