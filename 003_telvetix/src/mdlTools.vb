' Checks whether a required runtime version is installed by scanning the Windows global assembly
' cache folders on disk, and also provides a picture box with a toggled look. The version
' constants hold expected assembly versions, and the path constants hold folder paths with
' %systemroot% not yet expanded. The lookup functions expand a path, list its version-named
' subfolders and compare the leading version part with the one requested. GACList is filled by
' RetriveGAC before any lookup runs. Check_SAP_version tries the newer version first, so an older
' install can be reported separately.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO

Public Module mdlTools

#Region "GAC"

#Region "SAP Runtime"
    ''' <summary>
    ''' Expected assembly version strings, compared with the first underscore-separated part of each
    ''' cache subfolder name.
    ''' </summary>
    Public Class GACVersion
#Region "SAP RPT X86"
        Public Class CR_Versions_X86
            Public Const CR_BASE As String = "13.0.2000.0"
            Public Const CR_P22 As String = "13.0.3500.0"
        End Class
#End Region

    End Class

    ''' <summary>
    ''' Assembly folder paths kept with %systemroot% unexpanded; each lookup expands them with
    ''' Environment.ExpandEnvironmentVariables.
    ''' </summary>
    Public Class GACKey
        Public Class SAP_CR
            Public Const CR_X86_Engine As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.CrystalReports.Engine"
            Public Const CR_X86_Design As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.CrystalReports.Design"
            Public Const CR_X86_ReportSource As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportSource"
            Public Const CR_X86_Shared As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.Shared"
            Public Const CR_X86_WindowsForms As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.Windows.Forms"
            Public Const CR_X86_ReportAppCont As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.Controllers"
            Public Const CR_X86_ReportAppComm As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.CommLayer"
            Public Const CR_X86_ReportAppClient As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.ClientDoc"
            Public Const CR_X86_ReportAppData As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.DataDefModel"
            Public Const CR_X86_ReportAppCube As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.CubeDefModel"
            Public Const CR_X86_ReportAppDef As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.ReportDefModel"
            Public Const CR_X86_ReportAppDataSet As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.DataSetConversion"
            Public Const CR_X86_ReportAppXml As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.ReportAppServer.XmlSerialize"
            Public Const CR_X86_SharedRes As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.Shared.resources"
            Public Const CR_X86_WindowsFormRes As String = "%systemroot%\assembly\GAC_MSIL\CrystalDecisions.Windows.Forms.resources"
        End Class
    End Class

    ''' <summary>
    ''' Filled by RetriveGAC with each existing cache root name, followed by the full paths of that
    ''' root's subfolders; the lookups call RetriveGAC only when the list is empty.
    ''' </summary>
    Dim GACList As New List(Of String)

    Public Function Check_SAP_version() As Boolean
        RetriveGAC()
        ' The newer version is tested first because CheckGACAssembly also accepts any higher
        ' version. If that test fails, a match on the base version means the installed version is
        ' at least the base but below the newer one.
        If CheckGACAssembly(GACKey.SAP_CR.CR_X86_Engine, GACVersion.CR_Versions_X86.CR_P22) Then
            Return True
        ElseIf CheckGACAssembly(GACKey.SAP_CR.CR_X86_Engine, GACVersion.CR_Versions_X86.CR_BASE) Then
            Console.WriteLine("Rilevata una versione obsoleta di SAP Runtime")
            Return False
        Else
            Console.WriteLine("SAP Runtime non trovato")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each call appends to GACList without clearing it first.
    ''' </summary>
    Public Sub RetriveGAC()
        Dim FolderList As New List(Of String) From {
            "GAC",
            "GAC_32",
            "GAC_64",
            "GAC_MSIL",
            "NativeImages_v2.0.50727_32",
            "NativeImages_v2.0.50727_64",
            "NativeImages_v4.0.30319_32",
            "NativeImages_v4.0.30319_64"
        }

        For Each kfolder As String In FolderList
            Dim kPath As String = Path.Combine(Environment.ExpandEnvironmentVariables("%systemroot%\assembly"), kfolder)
            If Directory.Exists(kPath) Then
                GACList.Add(kfolder)
                ' Subfolders are stored as full paths, while the root itself is stored by name
                ' only.
                For Each folder As String In Directory.GetDirectories(kPath)
                    GACList.Add(folder)
                Next
            End If
        Next
    End Sub

    Public Function CheckGACAssembly(ByVal Key As String, ByVal Version As String) As Boolean
        If GACList.Count < 1 Then
            RetriveGAC()
        End If
        Dim AssemblyFolder As String = Environment.ExpandEnvironmentVariables(Key)
        If Directory.Exists(AssemblyFolder) Then
            For Each folder As String In Directory.GetDirectories(AssemblyFolder)
                Try
                    ' Cache folders are named version_culture_token, so a folder named like
                    ' 13.0.3500.0__token yields V = 13.0.3500.0.
                    Dim V As String = Path.GetFileName(folder).Split("_")(0)
                    If Version = V Then
                        Return True
                    ElseIf IsNumeric(V.Replace(".", "")) AndAlso IsNumeric(Version.Replace(".", "")) AndAlso New System.Version(V) >= New System.Version(Version) Then
                        Return True
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the full path of the first subfolder whose version equals Version exactly, with no
    ''' newer-version fallback, or an empty string when nothing matches.
    ''' </summary>
    Public Function GetAssembly(ByVal Key As String, ByVal Version As String, Optional Culture As String = "") As String
        If GACList.Count < 1 Then
            RetriveGAC()
        End If
        Dim AssemblyFolder As String = Environment.ExpandEnvironmentVariables(Key)
        If Directory.Exists(AssemblyFolder) Then
            For Each folder As String In Directory.GetDirectories(AssemblyFolder)
                Try
                    If Not String.IsNullOrEmpty(Culture) Then
                        ' The second part of the name is the culture, which is empty for neutral
                        ' assemblies. Because And evaluates both sides, a name without an
                        ' underscore throws on index 1 and is skipped by the Catch.
                        If (Version = Path.GetFileName(folder).Split("_")(0)) And (Culture = Path.GetFileName(folder).Split("_")(1)) Then
                            Return folder
                        End If
                    Else
                        If Version = Path.GetFileName(folder).Split("_")(0) Then
                            Return folder
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Return ""
    End Function
#End Region

#End Region

#Region "Classi UI"
    ''' <summary>
    ''' Picture box that switches between a selected and an unselected look on each click.
    ''' </summary>
    Public Class myPictureBox
        Inherits PictureBox

        Private Sub myPictureBox_Click(sender As Object, e As EventArgs) Handles Me.Click
            ' LightGray marks the selected state; any other back color, including the initial one,
            ' becomes LightGray on click.
            If Me.BackColor = Color.LightGray Then
                Me.BackColor = Color.White
            Else
                Me.BackColor = Color.LightGray
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
            If Me.BackColor = Color.LightGray Then
                ' The border is drawn around the clip rectangle, which is the area being
                ' repainted, before the base class paints the image.
                ControlPaint.DrawBorder(pe.Graphics, pe.ClipRectangle, Color.Gray, ButtonBorderStyle.Solid)
            Else
                ControlPaint.DrawBorder(pe.Graphics, pe.ClipRectangle, Color.Green, ButtonBorderStyle.Dashed)
            End If
            MyBase.OnPaint(pe)
        End Sub
    End Class
#End Region


End Module
