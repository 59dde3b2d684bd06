' Stand-in for the host program's common library (namespace EarthSoft.Common), which can't be had:
' messages, per-user values, the working folder, reversible encryption, password hashing,
' checksums, the log4net wrapper, and the database connection over a SQLite file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Mono.Data.Sqlite

Namespace EarthSoft.Common

    ''' <summary>A message box while a window is open, else a line on standard error. Tests set
    ''' BoxesOff; every text shown is kept in Shown.</summary>
    Public Class Message
        Public Enum Type
            Information
            [Error]
        End Enum

        Public Shared BoxesOff As Boolean
        Public Shared ReadOnly Shown As New List(Of String)

        Public Shared Function Show(ex As Exception) As DialogResult
            Return Show(ex.Message, Type.Error, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        End Function

        Public Shared Function Show(text As String, kind As Type, caption As String, buttons As MessageBoxButtons, defaultButton As MessageBoxDefaultButton) As DialogResult
            Shown.Add(text)
            If BoxesOff OrElse Application.OpenForms.Count = 0 Then
                Console.Error.WriteLine(text)
                Return DialogResult.OK
            End If
            Return MessageBox.Show(text, caption, buttons, If(kind = Type.Error, MessageBoxIcon.Error, MessageBoxIcon.Information), defaultButton)
        End Function
    End Class

    ''' <summary>Per-user values that last between runs, in a file of the working folder.</summary>
    Public Class CurrentUser
        Private Shared Function FileName() As String
            Return Path.Combine(Settings.GetLocalWorkingFolder(), "CurrentUser.txt")
        End Function

        Public Shared Function GetCurrentUser() As CurrentUser
            Return New CurrentUser()
        End Function

        Private Shared Function Values() As Dictionary(Of String, String)
            If Not File.Exists(FileName) Then Return New Dictionary(Of String, String)
            Return File.ReadAllLines(FileName).Select(Function(l) l.Split({ControlChars.Tab}, 2)).ToDictionary(Function(p) p(0), Function(p) p(1))
        End Function

        Public Function GetValue(key As String, defaultValue As String) As String
            Dim value As String = Nothing
            Return If(Values().TryGetValue(key, value), value, defaultValue)
        End Function

        Public Sub SetValue(key As String, value As String)
            Dim all As Dictionary(Of String, String) = Values()
            all(key) = value
            File.WriteAllLines(FileName, all.Select(Function(p) p.Key & ControlChars.Tab & p.Value))
        End Sub
    End Class

    Public Class Settings
        Public Shared Function GetLocalWorkingFolder() As String
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EddHost")).FullName
        End Function
    End Class

    ''' <summary>AES under a key made from the user's and the machine's names.</summary>
    Public Class Encryption
        Private Shared Function NewCipher() As SymmetricAlgorithm
            Dim cipher As SymmetricAlgorithm = Aes.Create()
            Dim key As New Rfc2898DeriveBytes(Environment.UserName & Environment.MachineName, Encoding.UTF8.GetBytes("CurrentUser"), 1000)
            cipher.Key = key.GetBytes(32)
            cipher.IV = key.GetBytes(16)
            Return cipher
        End Function

        Public Shared Function EncryptStringBase64(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            Using cipher As SymmetricAlgorithm = NewCipher(), transform As ICryptoTransform = cipher.CreateEncryptor()
                Return Convert.ToBase64String(transform.TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Function

        Public Shared Function DecryptStringBase64(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim bytes As Byte() = Convert.FromBase64String(text)
            Using cipher As SymmetricAlgorithm = NewCipher(), transform As ICryptoTransform = cipher.CreateDecryptor()
                Return Encoding.UTF8.GetString(transform.TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Function
    End Class

    Public Class Resources
        Public Shared Function GetResourceManager(name As String) As System.Resources.ResourceManager
            Return New System.Resources.ResourceManager(name, GetType(Resources).Assembly)
        End Function
    End Class

    ''' <summary>Plain stand-in: the host's help system is not here.</summary>
    Public Class Help
        Public Shared Sub HelpRequested(sender As Object, hlpevent As HelpEventArgs)
            hlpevent.Handled = True
        End Sub
    End Class

    Public Class log4net
        Public Shared Function GetLogger(type As System.Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities

    Public Class [String]
        ''' <summary>One-way: the SHA-256 of the text, in base64.</summary>
        Public Shared Function HashPassword(text As System.String) As System.String
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        Public Shared Function ToUpper(value As Object) As System.String
            Return If(value Is Nothing, System.String.Empty, value.ToString.ToUpper())
        End Function
    End Class

    ''' <summary>The MD5 of a whole stream, in hex.</summary>
    Public Class Checksum
        Private ReadOnly hash As Byte()

        Public Sub New(stream As Stream)
            stream.Position = 0
            Using md5 As MD5 = MD5.Create()
                hash = md5.ComputeHash(stream)
            End Using
        End Sub

        Public Overrides Function ToString() As System.String
            Return BitConverter.ToString(hash).Replace("-", "")
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Data

    Public Class SafeSqlString
        Public ReadOnly Sql As String

        Public Sub New(sql As String)
            Me.Sql = sql
        End Sub
    End Class

    Public Class Facility
        Public Code As String
    End Class

    ''' <summary>The host's database connection over a SQLite file (schema: stubs/database.sql).</summary>
    Public Class Connection
        Private ReadOnly databaseFile As String
        Public ReadOnly FacilityId As Integer

        Public Sub New(databaseFile As String, facilityId As Integer)
            Me.databaseFile = databaseFile
            Me.FacilityId = facilityId
        End Sub

        Private Function Open() As SqliteConnection
            Dim connection As New SqliteConnection("Data Source=" & databaseFile)
            connection.Open()
            Return connection
        End Function

        Public ReadOnly Property SelectedFacility As Facility
            Get
                Using connection As SqliteConnection = Open(), command As SqliteCommand = connection.CreateCommand()
                    command.CommandText = "SELECT facility_code FROM dt_facility WHERE facility_id = @facility_id"
                    command.Parameters.AddWithValue("@facility_id", FacilityId)
                    Return New Facility With {.Code = Convert.ToString(command.ExecuteScalar())}
                End Using
            End Get
        End Property

        ''' <summary>Runs the SQL and fills the named table by column name; columns the table
        ''' lacks are skipped.</summary>
        Public Sub Fill(dataSet As DataSet, tableName As String, sql As SafeSqlString)
            Dim table As DataTable = dataSet.Tables(tableName)
            Using connection As SqliteConnection = Open(), command As SqliteCommand = connection.CreateCommand()
                command.CommandText = sql.Sql
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim values As Object() = Enumerable.Repeat(CObj(DBNull.Value), table.Columns.Count).ToArray()
                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim value As String = Convert.ToString(reader.GetValue(i))
                            If table.Columns.Contains(reader.GetName(i)) AndAlso value.Length > 0 Then values(table.Columns.IndexOf(reader.GetName(i))) = value
                        Next
                        table.Rows.Add(values)
                    End While
                End Using
            End Using
        End Sub
    End Class

End Namespace
