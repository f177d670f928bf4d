Imports System.IO
''' <summary>
''' Reads driver config files (*.dcf) from the folder in SerialDriverPath and extracts the protocol,
''' parameter names and driver ID by plain text search.
''' </summary>
Public Class clsConfigMgr

  ''' <summary>
  ''' Nothing inserts a separator, so without the trailing backslash "C:\Drv" &amp; "*.dcf" searches
  ''' for "C:\Drv*.dcf" in the parent folder.
  ''' </summary>
  Private msDrvPath As String 'path to config files ending with \
  Private msRev As String

  Public ReadOnly Property FileList() As String()
    Get
      FileList = BuildFileList()
    End Get
  End Property

  ''' <summary>
  ''' Returns bare file names, not full paths, and Nothing rather than an empty array when no .dcf
  ''' file is found.
  ''' </summary>
  Private Function BuildFileList() As String()
    Dim arFile As String()
    Dim N As Integer
    Dim sFile As String
    Dim sFileSpec As String

    'initialize variables
    arFile = Nothing
    N = 0

    'get the first config file
    sFileSpec = msDrvPath & "*.dcf"
    ' Dir keeps its search state globally, so no other Dir call may run between this call and the
    ' Dir() calls in the loop.
    sFile = Dir(sFileSpec, FileAttribute.Normal)
    Do Until Len(sFile) = 0

      'add to the file list
      ReDim Preserve arFile(N)
      arFile(N) = sFile
      N = N + 1

      'next driver
      sFile = Dir()
    Loop

    'return the file list
    BuildFileList = arFile

  End Function

  Public ReadOnly Property SWRevision() As String
    Get
      SWRevision = msRev
    End Get
  End Property

  Public Property SerialDriverPath() As String
    Get
      SerialDriverPath = msDrvPath
    End Get
    Set(ByVal Value As String)
      msDrvPath = Value
    End Set
  End Property

  ''' <summary>
  ''' Mode 0 keeps parameters with a request, 1 those with a command, 2 those with both;
  ''' non-matching parameters stay in the array as "" so positions follow file order.
  ''' </summary>
  Public Function GetParamList(ByVal ConfigFile As String, ByVal Mode As Integer) As String()
    'returns the list of command parameters in the driver config file
    Dim arName As String()
    Dim N As Integer
    Dim sFile As String
    Dim iStart As Integer
    Dim iEnd As Integer
    Dim sName As String
    Dim sProto As String
    Dim sPath As String
    Dim oSR As System.IO.StreamReader
    Dim iNext As Integer
    Dim bReq As Boolean
    Dim bCmd As Boolean

    'initialize variables
    arName = Nothing
    N = 0
    bReq = False
    bCmd = False
    Try

      'open the file for reading
      sPath = msDrvPath & ConfigFile
      oSR = New System.IO.StreamReader(sPath)
      sFile = oSR.ReadToEnd
      oSR.Close()

      'find the protocol
      sProto = ""
      iStart = InStr(sFile, "Protocol=")
      ' "Protocol=" is 9 characters, so dropping iStart + 8 characters removes everything up to
      ' and including the "=", e.g. iStart = 1 drops 9.
      If iStart > 0 Then
        'jump to the end of the protocol tag
        sFile = Right(sFile, Len(sFile) - (iStart + 8))

        'get the protocol name
        iEnd = InStr(sFile, vbCr)
        ' Values end at a carriage return, so a file without CR line ends gives no protocol and
        ' the method returns Nothing.
        If iEnd > 1 Then
          sProto = Left(sFile, iEnd - 1)
        End If
      End If
      If sProto <> "ASCII" And sProto <> "Modbus" Then
        'unrecognized protocol
        Return arName
      End If

      'find the first parameter
      iStart = InStr(sFile, "Name=")
      ' The search starts after the Protocol line, so a Name= tag placed before it is never read.
      Do Until iStart <= 0 'until no more parameters
        'reset the flags
        bReq = False
        bCmd = False

        'jump to the end of the name tag
        sFile = Right(sFile, Len(sFile) - (iStart + 4))

        'get the end of the parameter name
        iEnd = InStr(sFile, vbCr)
        ' A parameter with an empty name gets no array slot, which shifts the positions of all
        ' later parameters.
        If iEnd > 1 Then
          'get the beginning of the parameter info
          iNext = InStr(sFile, "Name=")
          If iNext = 0 Then
            'this is the last parameter in the file
            sName = Mid(sFile, iEnd + 1, Len(sFile) - iEnd)
          Else
            ' sName holds the lines after the name up to the next "Name=", i.e. only this
            ' parameter's keys.
            sName = Mid(sFile, iEnd + 1, iNext - iEnd)
          End If

          If sProto = "ASCII" Then
            'get the request string
            iNext = InStr(sName, "ReqString=")
            If iNext > 0 Then
              ' "ReqString=" is 10 characters, so iNext + 10 is the first character of the value;
              ' a CR there means the value is empty.
              If Mid(sName, iNext + 10, 1) <> vbCr Then
                'this parameter should be queried
                bReq = True
              End If
            End If

            'get the command string
            iNext = InStr(sName, "CmdString=")
            If iNext > 0 Then
              If Mid(sName, iNext + 10, 1) <> vbCr Then
                'this parameter can be written
                bCmd = True
              End If
            End If
          Else 'Modbus
            'get the request address
            iNext = InStr(sName, "ReqAddress=")
            If iNext > 0 Then
              ' "ReqAddress=" and "CmdAddress=" are 11 characters long, hence the offset of 11.
              If Mid(sName, iNext + 11, 1) <> vbCr Then
                'this parameter should be queried
                bReq = True
              End If
            End If

            'get the command address
            iNext = InStr(sName, "CmdAddress=")
            If iNext > 0 Then
              If Mid(sName, iNext + 11, 1) <> vbCr Then
                'this parameter can be written
                bCmd = True
              End If
            End If
          End If

          'add the parameter to the list
          ReDim Preserve arName(N)
          If (Mode = 0 And bReq) Or (Mode = 1 And bCmd) Or (Mode = 2 And bReq And bCmd) Then
            'this parameter should be inlcuded on the list
            arName(N) = Left(sFile, iEnd - 1)
          Else
            'this parameter does not match the filtering criteria and should not be included
            arName(N) = ""
          End If

          'increment the counter
          N = N + 1
        End If

        'load the next parameter
        iStart = InStr(sFile, "Name=")
      Loop

      'return the parameter list
      Return arName


    Catch ex As Exception
      'return what we have
      Return arName
    End Try


  End Function

  ''' <summary>
  ''' Unlike GetParamList this does not catch errors, so a missing or unreadable file throws to the
  ''' caller. Returns "" when the tag, its value or its ending CR is missing.
  ''' </summary>
  Public Function GetDriverID(ByVal ConfigFile As String) As String
    'returns the driver ID of the specified config file
    Dim iPos As Integer
    Dim iTerm As Integer
    Dim sStr As String
    Dim oSR As System.IO.StreamReader
    Dim sDid As String
    Dim sPath As String

    'initialize variables
    sDid = ""

    'open the file for reading
    sPath = msDrvPath & ConfigFile
    oSR = New System.IO.StreamReader(sPath)
    sStr = oSR.ReadToEnd
    oSR.Close()

    'find the driver id
    iPos = InStr(sStr, "DriverID=")
    If iPos > 0 Then
      'jump to the end of the driverID tag
      sStr = Right(sStr, Len(sStr) - (iPos + 8))

      'get the driver id
      iTerm = InStr(sStr, vbCr)
      If iTerm > 1 Then
        sDid = Left(sStr, iTerm - 1)
      End If
    End If

    'return the driver id
    Return sDid

  End Function

  Public Sub New()
    msRev = "Revision B"
  End Sub
End Class
