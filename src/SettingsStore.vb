Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' 설정 저장소. 구역(section) 아래에 키와 값을 두고 앗!백업.json 에 그대로 저장한다.
''' 구역과 키는 대소문자를 가리지 않는다. 없는 구역이나 키는 기본값을 돌려준다.
''' </summary>
Public Module SettingsStore
    ''' <summary>
    ''' One lock guards _jsonPath and _root; the private helpers do not lock, so they are only
    ''' called while the lock is held.
    ''' </summary>
    Private ReadOnly _lock As New Object()
    Private _jsonPath As String = String.Empty
    ''' <summary>
    ''' Until Initialize runs, the root is empty, so every getter returns its default.
    ''' </summary>
    Private _root As New JObject()

    '설정 파일을 읽는다. JSON 이 아직 없고 이전 버전의 INI 가 있으면 그 내용을 한 번 옮겨 온다.
    Public Sub Initialize(jsonPath As String, legacyIniPath As String)
        SyncLock _lock
            _jsonPath = jsonPath
            ' Each call starts from an empty root, so settings loaded before are dropped.
            _root = New JObject()
            If File.Exists(jsonPath) Then
                ' 날짜처럼 보이는 문자열도 적힌 그대로 읽는다.
                Using reader As New JsonTextReader(New StringReader(File.ReadAllText(jsonPath, Encoding.UTF8))) With {.DateParseHandling = DateParseHandling.None}
                    _root = JObject.Load(reader)
                End Using
            ElseIf File.Exists(legacyIniPath) Then
                ImportIni(legacyIniPath)
                ' The imported INI is written out at once, so the next start reads the JSON and
                ' the INI is not imported again.
                Save()
            End If
        End SyncLock
    End Sub

    '이전 버전의 INI: [구역] 아래 키=값 줄. 이전 버전은 시스템 기본 인코딩으로 썼다.
    Private Sub ImportIni(iniPath As String)
        Dim section As JObject = Nothing
        For Each raw As String In File.ReadAllLines(iniPath, Encoding.Default)
            Dim line As String = raw.Trim()
            ' A repeated header reuses the section already created, because GetSection finds it
            ' before creating one.
            If line.StartsWith("[", StringComparison.Ordinal) AndAlso line.EndsWith("]", StringComparison.Ordinal) Then
                section = GetSection(line.Substring(1, line.Length - 2).Trim(), True)
            ElseIf section IsNot Nothing AndAlso line.IndexOf("="c) > 0 AndAlso Not line.StartsWith(";", StringComparison.Ordinal) Then
                Dim eq As Integer = line.IndexOf("="c)
                ' Imported values are stored as strings, and the typed getters convert them later.
                PutValue(section, line.Substring(0, eq).Trim(), New JValue(line.Substring(eq + 1).Trim()))
            End If
        Next
    End Sub

    Private Function GetSection(section As String, create As Boolean) As JObject
        ' TryCast makes a non-object value under the section name count as missing.
        Dim sec = TryCast(_root.GetValue(section, StringComparison.OrdinalIgnoreCase), JObject)
        If sec Is Nothing AndAlso create Then
            sec = New JObject()
            ' Any same-named property, in any case, is removed first, because JObject.Add throws
            ' on a duplicate name.
            _root.Property(section, StringComparison.OrdinalIgnoreCase)?.Remove()
            _root.Add(section, sec)
        End If
        Return sec
    End Function

    Private Sub PutValue(sec As JObject, key As String, value As JValue)
        ' Removing the old property in any case leaves one key, spelled as last written; for
        ' example setting "Key" after "key" keeps only "Key".
        sec.Property(key, StringComparison.OrdinalIgnoreCase)?.Remove()
        sec.Add(key, value)
    End Sub

    Private Function GetValue(section As String, key As String) As JValue
        SyncLock _lock
            Dim sec = GetSection(section, False)
            Return If(sec Is Nothing, Nothing, TryCast(sec.GetValue(key, StringComparison.OrdinalIgnoreCase), JValue))
        End SyncLock
    End Function

    Private Sub Save()
        ' The whole file is rewritten on every set and every delete.
        File.WriteAllText(_jsonPath, _root.ToString(Formatting.Indented), Encoding.UTF8)
    End Sub

    Public Function GetConfig(section As String, key As String, defaultValue As String) As String
        Dim v As JValue = GetValue(section, key)
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return defaultValue
        ' Numbers and booleans come back as invariant text; for example true gives "True".
        Return Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GetConfigLong(section As String, key As String, defaultValue As Long) As Long
        Dim v As JValue = GetValue(section, key)
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return defaultValue
        If v.Type = JTokenType.Integer Then Return v.Value(Of Long)()
        '이전 버전에서 옮겨 온 값은 문자열이다.
        Return ValLong(Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture))
    End Function

    Public Function GetConfigBool(section As String, key As String, defaultValue As Boolean) As Boolean
        Dim v As JValue = GetValue(section, key)
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return defaultValue
        If v.Type = JTokenType.Boolean Then Return v.Value(Of Boolean)()
        '이전 버전에서 옮겨 온 값: "True"/"False" 또는 숫자(0 이 아니면 참).
        Dim text As String = Convert.ToString(v.Value, Globalization.CultureInfo.InvariantCulture)
        Dim b As Boolean
        If Boolean.TryParse(text, b) Then Return b
        Return ValLong(text) <> 0
    End Function

    Public Sub SetConfig(section As String, key As String, value As String)
        SetJValue(section, key, New JValue(value))
    End Sub

    Public Sub SetConfig(section As String, key As String, value As Long)
        SetJValue(section, key, New JValue(value))
    End Sub

    Public Sub SetConfig(section As String, key As String, value As Boolean)
        SetJValue(section, key, New JValue(value))
    End Sub

    Private Sub SetJValue(section As String, key As String, value As JValue)
        SyncLock _lock
            PutValue(GetSection(section, True), key, value)
            ' Saving inside the lock keeps concurrent writers from overlapping their file writes.
            Save()
        End SyncLock
    End Sub

    Public Sub DeleteConfig(section As String, key As String)
        SyncLock _lock
            Dim sec = GetSection(section, False)
            If sec Is Nothing Then Return
            ' The file is saved even when the key was not present.
            sec.Property(key, StringComparison.OrdinalIgnoreCase)?.Remove()
            Save()
        End SyncLock
    End Sub
End Module

''' <summary>이전 버전이 프로그램 폴더에 두던 설정 INI 파일.</summary>
Public Module LegacyIni
    Public ReadOnly Property LegacyIniFile As String
        Get
            ' The file name is joined to the program folder path.
            Return Path.Combine(AppPath, "앗!백업.ini")
        End Get
    End Property
End Module
