' Represents a row of the Images table for a patient image, with its display and calibration
' settings, through the ObjectCrud base class. The image file itself is stored in the
' application's Images folder, named by ImageID plus an extension. MoveFileIn places the file
' there and sets an initial Zoom from the image's pixel size. GetFileName later finds the file
' again by trying the known extensions.
Imports System.IO
Imports System.Drawing

Namespace Models
Public Class PatientImage
    Inherits ObjectCrud(Of PatientImage)

#Region "Table Properties"

    Private Const TableName As String = "Images"
    Public Property Analysed As Boolean
    Public Property Brightness As Double
    Public Property Calibrated As Boolean
    Public Property CalibrationBar As Double
    Public Property CalibrationBarOrientation As String
    Public Property Contrast As Double
    Public Property [Date] As Date
    Public Property DICOMOriginal As Boolean
    Public Property DPI As Double
    Public Property FlipX As Double
    Public Property FlipY As Double
    Public Property Height As Double
    Public Property ImageID As Guid
    Public Property ImageTypeID As Guid
    Public Property LiftSide As String
    Public Property LiftUsed As Double
    Public Property OldSystemId As String
    Public Property PatientID As Guid
    Public Property Reviewed As Boolean
    Public Property Rotation As Double
    Public Property Source As String
    Public Property Width As Double
    Public Property X0 As Double
    Public Property Y0 As Double
    Public Property Zoom As Double

#End Region

#Region "Constructors"


    ''' <summary>
    ''' Loads an existing record from a data row or an ID, as the base class interprets it.
    ''' </summary>
    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub


    ''' <summary>
    ''' A new record gets a fresh ImageID and defaults that treat it as already analysed, reviewed
    ''' and calibrated at 100 DPI, with no flip (scale factors of 1).
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        Me.ImageID = Guid.NewGuid()
        Me.Date = Now()
        Me.Analysed = True
        Me.Reviewed = True
        Me.LiftSide = "None"
        Me.FlipX = 1
        Me.FlipY = 1
        Me.Calibrated = True
        Me.DPI = 100
        Me.CalibrationBar = 1
        Me.CalibrationBarOrientation = "Horizontal"
    End Sub

#End Region

    ''' <summary>
    ''' Tries .jpg, .png, .bmp, .gif and .tif in that order and returns the first path that exists,
    ''' or Nothing if no file is found.
    ''' </summary>
    Public Function GetFileName() As String
        Dim exts As New List(Of String)
        With exts
            .Add(".jpg")
            .Add(".png")
            .Add(".bmp")
            .Add(".gif")
            .Add(".tif")
        End With

        Dim fileNames = (From ext In exts
                  Select FileUtils.GetSpecialDir(FileUtils.SpecialDir.Images, $"{Me.ImageID}{ext}")).ToList
        Return fileNames.FirstOrDefault(Function(fn) File.Exists(fn))
    End Function

    Public Sub MoveFileIn(filename As String, Optional ByVal deleteOriginal As Boolean = True)
        Dim ext = Path.GetExtension(filename).ToLower()
        ' The extension is lowercased, so an upper-case ".JPG" source is stored as ".jpg" and
        ' GetFileName can find it.
        Dim dest As String = FileUtils.GetSpecialDir(FileUtils.SpecialDir.Images, $"{Me.ImageID}{ext}")
        ' File.Copy does not overwrite, so this throws if a file for this ImageID and extension
        ' already exists.
        File.Copy(filename, dest)
        If deleteOriginal Then FileUtils.DeleteFile(filename)
        Try
            Using b = New Bitmap(dest)
                Dim bigside As Integer = Math.Max(b.Width, b.Height)
                ' A longest side of 3000 pixels gives a Zoom of 0.0005. Zoom is only set on this
                ' object here and is not saved.
                Me.Zoom = 1.5 / bigside 'nb at 100 dpi, assume screen is 200mm high and 1.5 screens fill width
            End Using
        Catch ex As Exception
            ' Used when the copied file cannot be opened as a Bitmap. It equals the zoom of an
            ' image whose longest side is 3750 pixels.
            Me.Zoom = 0.0004
        End Try
    End Sub

#Region "Lists"

    ''' <summary>
    ''' Both list helpers pass the where and orderBy text unchanged to the generic Lists helper for
    ''' the Images table.
    ''' </summary>
    Public Shared Function GetOne(Optional where As String = Nothing,
                                  Optional orderBy As String = Nothing) As PatientImage
        Return Lists(Of PatientImage).GetOne(TableName, where,
                                             orderBy)
    End Function

    Public Shared Function GetList(Optional where As String = Nothing,
                                   Optional orderBy As String = Nothing) As List(Of PatientImage)
        Return Lists(Of PatientImage).GetList(TableName, where,
                                              orderBy)
    End Function

#End Region 'Lists
End Class
End Namespace
