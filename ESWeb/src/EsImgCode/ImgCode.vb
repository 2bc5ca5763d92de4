#Region "generate validate code image"
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Web

Namespace EsImgCode

	''' <summary>
	''' Builds a random code, draws it into a GIF image and checks typed input against it. Settings
	''' live in shared fields that the write-only properties set before CreateImg runs. The code and
	''' image that CreateImg makes are kept per thread, and Code and Img read them afterwards.
	''' </summary>
	Public Class ImgCode
		Private Shared miCharNum As Integer = 4     '验证码字符数
		Private Shared miCharMode As Integer = 1    '验证码字符种类 1数字   2字符
		Private Shared miVerityMode As Integer = 0  '验证模式 0不区分大小写  1区分
		''' <summary>
		''' Because this is ThreadStatic, each thread sees only the code from its own last CreateImg
		''' call. A thread that never called it reads Nothing.
		''' </summary>
		<ThreadStatic()> Private Shared msCode As String                '产生的验证码
		Private Shared msFont As String = "Arial"   '字体
		Private Shared miWidth As Integer = 0           '图片宽度
		Private Shared miHeight As Integer = 20         '图片高度
		Private Const miFontSize As Integer = 12        '文字字体
		Private Const miConstWidthDegree As Integer = 12       '每个字符所占的宽度
		Private Const miConstHeight As Integer = 20         '高度
		<ThreadStatic()> Private Shared mImg As Image                    '产生的图片
		''' <summary>
		''' The error number and description are set only when CreateImg fails, and a later success
		''' does not reset them.
		''' </summary>
		Private Shared miErrNumber As Integer                '错误号
		Private Shared msErrDescription As String          '错误描述
		Public Shared WriteOnly Property CharNum() As Integer
			Set(ByVal Value As Integer)
				miCharNum = Value
			End Set
		End Property

		Public Shared WriteOnly Property CharMode() As Integer
			Set(ByVal Value As Integer)
				miCharMode = Value
			End Set
		End Property

		Public Shared WriteOnly Property VerityMode() As Integer
			Set(ByVal Value As Integer)
				miVerityMode = Value
			End Set
		End Property

		Public Shared WriteOnly Property Font() As String
			Set(ByVal Value As String)
				msFont = Value
			End Set
		End Property

		Public Shared WriteOnly Property ImgWidth() As Integer
			Set(ByVal Value As Integer)
				miWidth = Value
			End Set
		End Property

		Public Shared WriteOnly Property ImgHeight() As Integer
			Set(ByVal Value As Integer)
				miHeight = Value
			End Set
		End Property

		Public Shared ReadOnly Property Code() As String
			Get
				Return msCode
			End Get
		End Property

		Public Shared ReadOnly Property Img() As Image
			Get
				Return mImg
			End Get
		End Property

		Public Shared ReadOnly Property ErrNumber() As Integer
			Get
				Return miErrNumber
			End Get
		End Property

		Public Shared ReadOnly Property ErrDescription() As String
			Get
				Return msErrDescription
			End Get
		End Property

		''' <summary>
		''' Returns True when the image was made. On any exception it records -2 and the message in
		''' ErrNumber and ErrDescription and returns False.
		''' </summary>
		Public Shared Function CreateImg() As Boolean
			'默认128*20*12   12
			If miCharNum < 2 Or miCharNum > 8 Then
				miCharNum = 4
			End If
			msCode = GetRandomCode()
			Dim iWidth As Integer = miWidth
			' A width of zero or less is derived as 12 pixels per character, so the default 4
			' characters give 48 pixels.
			If iWidth <= 0 Then
				iWidth = System.Math.Ceiling(miCharNum * miConstWidthDegree)
			End If
			' Unlike the width, a height of zero or less is written back to the shared field, so
			' it persists for later calls.
			If miHeight <= 0 Then
				miHeight = miConstHeight
			End If

			Dim bmp As New Bitmap(iWidth, miHeight)
			Dim g As Graphics = Graphics.FromImage(bmp)
			Try
				g.Clear(Color.White)
				Dim ft As New Font(msFont, miFontSize)
				Dim rt As New Rectangle(0, 0, bmp.Width, bmp.Width)
				Dim lg As New LinearGradientBrush(rt, Color.Blue, Color.Purple, 1.2F, True)
				g.DrawString(msCode, ft, lg, 2, 2)
				ft.Dispose()
				lg.Dispose()
				Dim pn As New Pen(Color.SaddleBrown)
				g.DrawRectangle(pn, 0, 0, bmp.Width - 1, bmp.Height - 1)
				pn.Dispose()
				' The bitmap is encoded as a GIF in memory and loaded again, so Img holds that
				' decoded image and not bmp, which is disposed below.
				Dim ms As New MemoryStream
				bmp.Save(ms, ImageFormat.Gif)
				Dim bm As Image = Image.FromStream(ms)
				ms = Nothing
				g.DrawImage(bm, 2, 2, iWidth, miHeight)
				mImg = bm
			Catch e As Exception
				miErrNumber = -2
				msErrDescription = e.Message
				g.Dispose()
				bmp.Dispose()
				Return False
			End Try
			g.Dispose()
			bmp.Dispose()
			Return True
		End Function

		'产生随机码
		Private Shared Function GetRandomCode() As String
			Dim RandomCode As String = ""
			Dim rd As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
			Dim sChar As String = ""
			Dim i As Integer = 0
			' Mode 1 uses digits only, mode 2 uses letters only, and any other value uses both.
			If miCharMode.Equals(1) Then
				sChar = "0123456789"
			ElseIf miCharMode.Equals(2) Then
				sChar = "abcdefghijkmnpqrstuvwyzABCDEFGHJKLMNPQRSTUVWYZ"
			Else
				sChar = "0123456789abcdefghijkmnpqrstuvwyzABCDEFGHJKLMNPQRSTUVWYZ"
			End If
			' Each character takes four random bytes read as an unsigned 32-bit value, modulo the
			' alphabet length. For example, 25 with the 10 digits picks index 5, which is "5".
			Dim buf(3) As Byte
			For i = 1 To miCharNum
				rd.GetBytes(buf)
				RandomCode &= sChar.Substring(CInt(BitConverter.ToUInt32(buf, 0) Mod CUInt(sChar.Length)), 1)
			Next
			Return RandomCode
		End Function

		'验证验证码是否正确
		Public Shared Function GetVerity(ByVal vfcode As String, ByVal imgcode As String) As Boolean
			' In mode 0 both sides are upper-cased, so "ab3d" matches "AB3D". Any other mode
			' compares them exactly.
			If miVerityMode.Equals(0) Then
				imgcode = imgcode.ToUpper()
				vfcode = vfcode.ToUpper()
			End If
			If vfcode.Equals(imgcode) Then
				Return True
			Else
				Return False
			End If
		End Function

	End Class

End Namespace
#End Region
