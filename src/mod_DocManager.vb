Imports System.IO
Module mod_DocManager
  ''' <summary>
  ''' The length of IDStr fixes the width of every folder and file number built here, and its
  ''' characters fill the left side of shorter IDs.
  ''' </summary>
  Public IDStr As String = "00000000000"

    ''' <summary>
    ''' Files card data under DocPath/&lt;two characters&gt;/&lt;padded ID&gt;/ and creates both
    ''' folder levels if they are missing. It returns True whenever it finishes without an
    ''' exception, even for an unknown KartenTyp, where nothing is written.
    ''' </summary>
    Public Function SaveDoc(ByVal IDVKTS As Long, ByVal KartenTyp As String, ByVal IDPat As Long, ByVal Ver_Versicherten_ID As String, ByVal Per_Vorname As String, ByVal Per_Nachname As String, ByVal Kos_Kostentraegerkennung As String) As Boolean
    Dim dis As DirectoryInfo
    Dim fi As FileInfo
    Dim ExePath As String = My.Application.Info.DirectoryPath & "/"
    Dim i As Integer
    Dim NumberStr, FilenameStr As String
    Dim ZielPfad, NumPfad, FilePfad As String
    Dim Filename, Filename_Ziel As String

    ' Appending IDPat to IDStr and taking IDStr.Length characters from position len(IDPat) keeps
    ' the right-hand end. For example, with 11 characters and IDPat 1234, Substring(4, 11) puts
    ' 1234 behind seven IDStr characters. An ID longer than 11 digits keeps only its last 11.
    NumberStr = IDStr & IDPat
    NumberStr = NumberStr.Substring(IDPat.ToString.Length, IDStr.Length)
    ' The last two characters (34 for 1234) spread patients over at most 100 first-level folders.
    NumPfad = NumberStr.Substring(NumberStr.Length - 2, 2).ToString
    ZielPfad = m_Data.DocPath & "/" & NumPfad

    dis = New DirectoryInfo(ZielPfad)
    If dis.Exists = False Then
      MkDir(m_Data.DocPath & "/" & NumPfad)
    End If

    FilePfad = m_Data.DocPath & "/" & NumPfad & "/" & NumberStr
    dis = New DirectoryInfo(FilePfad)
    If dis.Exists = False Then
      MkDir(m_Data.DocPath & "/" & NumPfad & "/" & NumberStr)
    End If

    FilenameStr = IDStr & IDPat
    ' Gives the same value as NumberStr, measured from the end of the string.
    FilenameStr = FilenameStr.Substring(FilenameStr.Length - IDStr.Length, IDStr.Length).ToString

    Select Case UCase(KartenTyp)
      Case "EGK"
        ' VKPath is joined without a separator, so it must already end with one. FileCopy raises
        ' an exception if PD or VD is missing, while GVD and PB are copied only when they exist.
        ' Each source file is deleted after it is copied.
        Filename = m_Data.VKPath.ToString & "EF_PD.xml"
        Filename_Ziel = m_Data.DocPath & "/" & NumPfad & "/" & NumberStr & "/EGK_" & FilenameStr & "_EF_PD.xml"
        FileCopy(Filename, Filename_Ziel)
        Kill(Filename)

        Filename = m_Data.VKPath.ToString & "EF_VD.xml"
        Filename_Ziel = m_Data.DocPath & "/" & NumPfad & "/" & NumberStr & "/EGK_" & FilenameStr & "_EF_VD.xml"
        FileCopy(Filename, Filename_Ziel)
        Kill(Filename)

        Filename = m_Data.VKPath.ToString & "EF_GVD.xml"
        fi = New FileInfo(Filename)
        If fi.Exists = True Then
          Filename_Ziel = m_Data.DocPath & "/" & NumPfad & "/" & NumberStr & "/EGK_" & FilenameStr & "_EF_GVD.xml"
          FileCopy(Filename, Filename_Ziel)
          Kill(Filename)
        End If

        Filename = m_Data.VKPath.ToString & "EF_PB.jpg"
        fi = New FileInfo(Filename)
        If fi.Exists = True Then
          Filename_Ziel = m_Data.DocPath & "/" & NumPfad & "/" & NumberStr & "/EGK_" & FilenameStr & "_EF_PB.jpg"
          FileCopy(Filename, Filename_Ziel)
          Kill(Filename)
        End If
      Case "KVK"
        Filename_Ziel = m_Data.DocPath & "/" & NumPfad & "/" & NumberStr & "/KVK_" & FilenameStr & ".txt"
        ' Element 0 of DataStr split at line feeds is skipped, and each later segment becomes one
        ' line in the output file.
        FileOpen(1, Filename_Ziel, OpenMode.Output)
        For i = 1 To DataStr.Split(vbLf).Length - 1
          PrintLine(1, DataStr.Split(vbLf).GetValue(i).ToString)
        Next
        FileClose(1)

    End Select
    SaveDoc = True
  End Function
  ''' <summary>
  ''' Only the exact string "EGKPB" yields a path, with no UCase as in SaveDoc; any other type
  ''' returns an empty string. The path is built but not checked for an existing file.
  ''' </summary>
  Public Function LoadDocImage(ByVal IDVKTS As Long, ByVal IDPat As Long, ByVal ImgType As String) As String
    Select Case ImgType
      Case "EGKPB"
        LoadDocImage = FileNamePath(IDPat) & "EGK_" & FileNameNum(IDPat) & "_EF_PB.JPG"
      Case Else
        LoadDocImage = ""
    End Select
  End Function
  ''' <summary>
  ''' Creates any missing folder level as a side effect, even when a caller only wants the path, and
  ''' returns the path ending in "/".
  ''' </summary>
  Private Function FileNamePath(ByVal IDPat As Long) As String
    Dim di As DirectoryInfo
    Dim NumberStr, NumPfad, DirString As String

    NumberStr = IDStr & IDPat
    NumberStr = NumberStr.Substring(IDPat.ToString.Length, IDStr.Length)
    NumPfad = NumberStr.Substring(NumberStr.Length - 2, 2).ToString
    DirString = m_Data.DocPath & "/" & NumPfad
    di = New DirectoryInfo(DirString)
    If di.Exists = False Then
      MkDir(DirString)
    End If
    DirString = DirString & "/" & NumberStr & "/"
    di = New DirectoryInfo(DirString)
    If di.Exists = False Then
      MkDir(DirString)
    End If
    FileNamePath = DirString

  End Function
  ''' <summary>
  ''' Pads the ID the same way as SaveDoc's FilenameStr, so the image name matches the saved one.
  ''' </summary>
  Private Function FileNameNum(ByVal IDVKTS As Long) As String
    Dim NumberStr As String

    NumberStr = IDStr & IDVKTS
    FileNameNum = NumberStr.Substring(IDVKTS.ToString.Length, IDStr.Length)

  End Function

End Module
