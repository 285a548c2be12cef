' Converts a PDF named sample.pdf, resolved against the current directory, into images through the
' native pdf2image library, driven by two button handlers on this form. Both handlers follow the
' same call order: open a handle with apOpen, stop on a negative code, set output properties, read
' the page count, convert pages one at a time while advancing the progress bar, close the handle,
' then report elapsed milliseconds from GetTickCount. The handle is local to each click, and the
' loop's failure and success paths both close it. The first button writes JPEG files and the
' second writes LZW-compressed TIFF with the multi-page property set.
Option Explicit On

Public Class MainFrame
    '----------------------------------------------------------------------------
    Private Const AP_PROP_OUTDIR = 1
    Private Const AP_PROP_PREFIX = 2
    Private Const AP_PROP_PAGEZOOM = 3
    Private Const AP_PROP_BGCOLOR = 4
    Private Const AP_PROP_IMAGETYPE = 5
    Private Const AP_PROP_BITCOUNT = 6
    Private Const AP_PROP_XDPI = 7
    Private Const AP_PROP_YDPI = 8
    Private Const AP_PROP_QUALITY = 9
    Private Const AP_PROP_COMPRESSION = 10
    Private Const AP_PROP_MULTIPAGES = 11
    Private Const AP_PROP_GRAYSCALE = 12
    Private Const AP_PROP_XDIMENSIONS = 13
    Private Const AP_PROP_YDIMENSIONS = 14
    Private Const AP_PROP_ROTATEANGLE = 15

    ''' <summary>
    ''' These page-information indexes are read back with apGetProperty after opening; only the page
    ''' count is queried here, written into the ByRef nValue argument.
    ''' </summary>
    Private Const AP_PROP_PAGECOUNT = 20
    Private Const AP_PROP_PAGEHEIGHT = 21
    Private Const AP_PROP_PAGEWIDTH = 22

    ''' <summary>
    ''' Codes passed in nValue together with AP_PROP_COMPRESSION when the image type is TIFF.
    ''' </summary>
    Private Const AP_TIFF_COMPRESSION_NONE = 0
    Private Const AP_TIFF_COMPRESSION_LZW = 1
    Private Const AP_TIFF_COMPRESSION_JPEG = 2
    Private Const AP_TIFF_COMPRESSION_PACKBITS = 3
    Private Const AP_TIFF_COMPRESSION_CCITTG4 = 4
    Private Const AP_TIFF_COMPRESSION_CCITTG3 = 5
    Private Const AP_TIFF_COMPRESSION_RLE = 6

    ''' <summary>
    ''' Image type codes for AP_PROP_IMAGETYPE; the JPEG and TIFF names are aliases carrying the
    ''' same numbers as JPG and TIF.
    ''' </summary>
    Private Const AP_IMAGE_BMP = 1
    Private Const AP_IMAGE_EMF = 2
    Private Const AP_IMAGE_WMF = 3
    Private Const AP_IMAGE_JPG = 4
    Private Const AP_IMAGE_PNG = 5
    Private Const AP_IMAGE_GIF = 6
    Private Const AP_IMAGE_TIF = 7
    Private Const AP_IMAGE_PCX = 8
    Private Const AP_IMAGE_JPEG = AP_IMAGE_JPG
    Private Const AP_IMAGE_TIFF = AP_IMAGE_TIF

    ''' <summary>
    ''' RTN_OK is the value each apConvertPage result is compared against; the negative codes are
    ''' the ones apOpen returns instead of a handle.
    ''' </summary>
    Private Const RTN_OK = 1
    Private Const ERR_UNKNOWN = -99
    Private Const ERR_OVER_MAXTHREADS = -1
    Private Const ERR_FILE_UNEXIST = -2
    Private Const ERR_FILE_DAMAGED = -3
    Private Const ERR_FILE_RESTRICTED = -4
    Private Const ERR_INVALID_PAGE = -5
    Private Const ERR_CONVERT_FAILURE = -8
    Private Const ERR_INVALID_STREAM = -9
    Private Const ERR_INVALID_HANDLE = -10

    Private Const OFS_MAXPATHNAME = 128
    '----------------------------------------------------------------------------
    'Convert
    '----------------------------------------------------------------------------
    Private Declare Function apOpen Lib "pdf2image.dll" (ByVal lpFileName As String, ByVal lpOwnerPw As String, ByVal lpUserPw As String) As Integer
    ''' <summary>
    ''' Each call after apOpen takes the Integer handle that apOpen returned.
    ''' </summary>
    Private Declare Function apClose Lib "pdf2image.dll" (ByVal nHandle As Integer) As Integer
    Private Declare Function apConvert Lib "pdf2image.dll" (ByVal nHandle As Integer) As Integer
    Private Declare Function apConvertPage Lib "pdf2image.dll" (ByVal nHandle As Integer, ByVal nPageNo As Integer) As Integer
    Private Declare Function apConvertPageToStream Lib "pdf2image.dll" (ByVal nHandle As Integer, ByVal nPageNo As Integer, ByRef pImageStream As Integer, ByRef nSize As Integer) As Integer
    ''' <summary>
    ''' String-valued properties go in lpValue with nValue 0, while numeric ones pass an empty
    ''' lpValue and the number in nValue, as the calls below show.
    ''' </summary>
    Private Declare Function apSetProperty Lib "pdf2image.dll" (ByVal nHandle As Integer, ByVal nIndex As Integer, ByVal lpValue As String, ByVal nValue As Integer, ByVal nOther As Integer) As Integer
    Private Declare Function apGetProperty Lib "pdf2image.dll" (ByVal nHandle As Integer, ByVal nIndex As Integer, ByVal lpValue As String, ByRef nValue As Integer) As Integer
    'Kernel外部函数
    Private Declare Function GetTickCount Lib "kernel32" Alias "GetTickCount" () As Integer
    Private Declare Function GetCurrentProcess Lib "kernel32" Alias "GetCurrentProcess" () As Integer
    Private Declare Function ReadProcessMemory Lib "kernel32" Alias "ReadProcessMemory" (ByVal hProcess As Integer, ByVal lpBaseAddress As Integer, ByVal lpBuffer() As Byte, ByVal nSize As Integer, ByRef lpNumberOfBytesWritten As Integer) As Integer

    ''' <summary>
    ''' Converts every page of sample.pdf into JPEG files under ./demo1 with the prefix myimg, at
    ''' 120 by 120 dpi and quality 75.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim nBgn As Integer
        Dim nEnd As Integer
        Dim nPageCount As Integer

        'get tickcount to nBgn
        nBgn = GetTickCount()


        'open pdf file
        Dim hdoc As Integer
        hdoc = apOpen("sample.pdf", "", "")
        ' A negative code ends the click before any property is set or any file is written.
        Select Case hdoc
            Case ERR_OVER_MAXTHREADS
                MsgBox("Over the limit amount of threads,please waiting!")
                Exit Sub
            Case ERR_FILE_UNEXIST
                MsgBox("Source pdf file unexist!")
                Exit Sub
            Case ERR_FILE_DAMAGED
                MsgBox("Source pdf file damaged!")
                Exit Sub
            Case ERR_FILE_RESTRICTED
                MsgBox("Source pdf file restricted!")
                Exit Sub
            Case Is < 0
                MsgBox("Source pdf file open failed!")
                Exit Sub
            Case Else
        End Select

        'set to file
        apSetProperty(hdoc, AP_PROP_OUTDIR, "./demo1", 0, 0)
        apSetProperty(hdoc, AP_PROP_PREFIX, "myimg", 0, 0)
        apSetProperty(hdoc, AP_PROP_IMAGETYPE, "", AP_IMAGE_JPG, 0)
        apSetProperty(hdoc, AP_PROP_XDPI, "", 120, 0)
        apSetProperty(hdoc, AP_PROP_YDPI, "", 120, 0)
        apSetProperty(hdoc, AP_PROP_QUALITY, "", 75, 0)

        ' If nPageCount comes back 0 the loop body never runs, yet the handle is still closed and
        ' the success message is still shown.
        apGetProperty(hdoc, AP_PROP_PAGECOUNT, "", nPageCount)
        ' Pages are numbered from 1; conversion stops at the first page whose result differs from
        ' RTN_OK, and the handle is closed before the message.
        For i As Integer = 1 To nPageCount
            If apConvertPage(hdoc, i) <> RTN_OK Then
                apClose(hdoc)
                MsgBox("Conversion failed at page " & i & "!")
                Exit Sub
            End If

            '设置进度条进度
            m_ProgressBar.Value = i / nPageCount * 100
        Next

        ' The handle is closed after the last page has been converted, or at the first page that
        ' fails.
        apClose(hdoc)

        'get tickcount to nEnd
        nEnd = GetTickCount()

        ' The two tick readings bracket opening, the property calls, every page conversion and
        ' closing, so all of these count toward the reported milliseconds.
        MsgBox("Conversion successful,it passed " & (nEnd - nBgn) & "ms!")
    End Sub


    ''' <summary>
    ''' Same sequence as Button1_Click, but writes TIFF output under ./demo2 with prefix myimgaaa,
    ''' LZW compression and the multi-page property set.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim nBgn As Integer
        Dim nEnd As Integer
        Dim nPageCount As Integer

        'get tickcount to nBgn
        nBgn = GetTickCount()


        'open pdf file
        Dim hdoc As Integer
        hdoc = apOpen("sample.pdf", "", "")
        Select Case hdoc
            Case ERR_OVER_MAXTHREADS
                MsgBox("Over the limit amount of threads,please waiting!")
                Exit Sub
            Case ERR_FILE_UNEXIST
                MsgBox("Source pdf file unexist!")
                Exit Sub
            Case ERR_FILE_DAMAGED
                MsgBox("Source pdf file damaged!")
                Exit Sub
            Case ERR_FILE_RESTRICTED
                MsgBox("Source pdf file restricted!")
                Exit Sub
            Case Is < 0
                MsgBox("Source pdf file open failed!")
                Exit Sub
            Case Else
        End Select

        'set to file
        apSetProperty(hdoc, AP_PROP_OUTDIR, "./demo2", 0, 0)
        apSetProperty(hdoc, AP_PROP_PREFIX, "myimgaaa", 0, 0)
        apSetProperty(hdoc, AP_PROP_IMAGETYPE, "", AP_IMAGE_TIF, 0)
        apSetProperty(hdoc, AP_PROP_XDPI, "", 120, 0)
        apSetProperty(hdoc, AP_PROP_YDPI, "", 120, 0)
        apSetProperty(hdoc, AP_PROP_COMPRESSION, "", AP_TIFF_COMPRESSION_LZW, 0)
        ' True is passed to the Integer nValue parameter, which Visual Basic converts to -1.
        apSetProperty(hdoc, AP_PROP_MULTIPAGES, "", True, 0)

        apGetProperty(hdoc, AP_PROP_PAGECOUNT, "", nPageCount)
        For i As Integer = 1 To nPageCount
            If apConvertPage(hdoc, i) <> RTN_OK Then
                apClose(hdoc)
                MsgBox("Conversion failed at page " & i & "!")
                Exit Sub
            End If

            '设置进度条进度
            m_ProgressBar.Value = i / nPageCount * 100
        Next

        ' Reached only when every page returned RTN_OK; the failure branch inside the loop closes
        ' the handle itself.
        apClose(hdoc)

        'get tickcount to nEnd
        nEnd = GetTickCount()

        ' As in the first handler, the elapsed time includes opening, property setup, conversion
        ' and closing.
        MsgBox("Conversion successful,it passed " & (nEnd - nBgn) & "ms!")
    End Sub
End Class
