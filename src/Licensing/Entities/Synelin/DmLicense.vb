' Drives a license-service object to find, lock or unlock a license for the current process, using
' a fixed address string chosen by the caller's AegisFeature. Find and Lock resolve the process id
' first. They then set the service's parent window and process id before each request. A private
' Locked flag records whether this instance applied a lock: Lock uses it to choose between
' checking and applying, and Unlock does nothing unless it is set. Service failures are logged and
' rethrown as LicenseException, except in Unlock, which logs and continues.
Imports EwLicenseServicesLib
Imports iRing.Utilities.Logging
Imports ZaltaLor.Licensing.Exceptions

Namespace Licensing.Entities.Synelin
	Public Class DmLicense
		Implements ZaltaLor.Licensing.Interfaces.IDMLicense

		''' <summary>
		''' The values double as keys into _licenseAddress: Designer (1) and Analyzer (2) have
		''' entries, while None (0) has none.
		''' </summary>
		Public Enum AegisFeature
			None = 0
			Designer = 1
			Analyzer = 2
		End Enum

		Private ReadOnly _coreLicense As New EwLicenseServicesClass
		Private Const DLL_LICENSEADDRESS As String = "{F529B5E7-8829-4D3B-ABED-D3A3EF11077E}"
		Private Const LICENSEADDRESS_GEOLOGY As String = "{8AE80319-1021-4EB3-8F50-96443CA9E72F}"
		''' <summary>
		''' Shared by every instance, filled once by the shared constructor and only read
		''' afterwards.
		''' </summary>
		Private Shared _licenseAddress As Dictionary(Of Integer, String)
		''' <summary>
		''' Changed only through Locked, which logs every read and write; it tracks this instance's
		''' lock, not the service's own state.
		''' </summary>
		Private _IsDMLocked As Boolean

		Shared Sub New()
			_licenseAddress = New Dictionary(Of Integer, String) From {
				{1, DLL_LICENSEADDRESS},
				{2, LICENSEADDRESS_GEOLOGY}
			}
		End Sub


		Public Property NoNags As Boolean Implements Interfaces.IDMLicense.NoNags
			Get
				' The service stores the flag as an integer, so any value other than 1 reads as
				' False, and the setter writes only 1 or 0.
				Return _coreLicense.NoNags = 1
			End Get
			Set(setting As Boolean)
				_coreLicense.NoNags = If(setting, 1, 0)
			End Set
		End Property

		Public Property Locked As Boolean
			Get
				Dim logger = Serilog.Log.ForContext(Of DmLicense)()
				logger.Information("Getting the locked status of this Synelin license: {Status}", _IsDMLocked)
				Return _IsDMLocked
			End Get
			Private Set(value As Boolean)
				_IsDMLocked = value
				Dim logger = Serilog.Log.ForContext(Of DmLicense)()
				logger.Information("Setting the locked status of this Synelin license to: {Status}", value)
			End Set
		End Property

		Public ReadOnly Property LockType As String Implements Interfaces.IDMLicense.LockType
			Get
				Dim outputSting As String
				' Turns the service's license type into a display name; ewLicenseTypeDesigner and
				' ewLicenseTypeAegisGeology60 give the same name, and unlisted types give the
				' unknown text.
				Select Case _coreLicense.LicenseType
					Case EwLicenseType.ewLicenseTypeDesigner
						outputSting = "Aegis Geology "
					Case EwLicenseType.ewLicenseTypeAegisAnalyser
						outputSting = "Aegis Analyser "
					Case EwLicenseType.ewLicenseTypeAegisDispatch
						outputSting = "Aegis Dispatch "
					Case EwLicenseType.ewLicenseTypeAegisTruck
						outputSting = "Aegis Truck "
					Case EwLicenseType.ewLicenseTypeAegisElectronicDataCapture
						outputSting = "Aegis Electronic Data Capture "
					Case EwLicenseType.ewLicenseTypeNone
						outputSting = "None "
					Case EwLicenseType.ewLicenseTypeViewer
						outputSting = "Viewer "
					Case EwLicenseType.ewLicenseTypePCDV
						outputSting = "Strategic Evaluation Designer "
					Case EwLicenseType.ewLicenseTypeAegisGeologyPlus
						outputSting = "Aegis Geology Plus "
					Case EwLicenseType.ewLicenseTypeAegisGeology60
						outputSting = "Aegis Geology "
					Case Else
						outputSting = "Unknown type "
						Exit Select
				End Select
				Return outputSting
			End Get
		End Property

		Public ReadOnly Property ExpiryDate As Date Implements Interfaces.IDMLicense.ExpiryDate
			Get
				Dim logger = LogManager.GetDefaultContextLogger()
				logger.Information("The Synelin license will expire on the {Date}", _coreLicense.ExpiryDate)
				Return _coreLicense.ExpiryDate
			End Get
		End Property
				

		Public Function Find(windowHandle As IntPtr, feature As AegisFeature) As Boolean Implements Interfaces.IDMLicense.Find
			Dim processId As Integer
			LogManager.GetDefaultContextLogger().Information("Finding an Aegis license")
			' The public overload supplies the current process id, so callers pass only the window
			' and the feature.
			processId = Process.GetCurrentProcess.Id
			Return Find(windowHandle, processId, feature)
		End Function

		Private Function Find(hWnd As IntPtr, processId As Integer, feature As AegisFeature) As Boolean
			Try
				Dim hWndPtr As IntPtr = IntPtr.Zero
				' A zero handle, or one whose wrapper reports InvokeRequired, leaves hWndPtr at
				' IntPtr.Zero, so the service is given no parent window.
				If hWnd <> IntPtr.Zero Then
					Dim windowHandleWrapper As WindowHandleWrapper = New WindowHandleWrapper(hWnd)
					If Not windowHandleWrapper.InvokeRequired Then hWndPtr = hWnd
				End If
				Dim logger = LogManager.GetDefaultContextLogger()
				logger.Information("Setting the Parent Window for the Aegis license check")
				_coreLicense.ParentWindow = hWndPtr.ToInt32
				_coreLicense.ProcessID = processId
				' For example, Analyzer (2) passes the second address, while None (0) throws
				' KeyNotFoundException here, which the Catch wraps in LicenseException; success
				' means FindLicense returned without throwing, so this method never returns False.
				_coreLicense.FindLicense(_licenseAddress(feature))
				LogManager.GetDefaultContextLogger().Information("Found the Aegis license")
				Return True
			Catch ex As Exception
				Dim logger = LogManager.GetDefaultContextLogger()
				logger.Error(ex, "An unexpected error ocurred while initializing the license")
				' The caught exception is logged in full, but only its message is carried into the
				' LicenseException.
				Throw _
					New LicenseException($"An error ocurred while initializing the license: {ex.Message}")
			End Try
		End Function

		Public Sub Lock(windowHandle As IntPtr, feature As AegisFeature) Implements Interfaces.IDMLicense.Lock
			Dim processId As Integer
			LogManager.GetDefaultContextLogger().Information("Locking an Aegis license")
			processId = Process.GetCurrentProcess.Id
			LogManager.GetDefaultContextLogger().Information("Requesting the lock from the Aegis license service")
			Lock(windowHandle, processId, feature)
			LogManager.GetDefaultContextLogger().Information("Finished locking the Aegis license")
		End Sub

		Private Sub Lock(hWnd As IntPtr, processId As Integer, feature As AegisFeature)
			Try
				Dim hWndPtr As IntPtr = IntPtr.Zero
				If hWnd <> IntPtr.Zero Then
					Dim windowHandleWrapper As WindowHandleWrapper = New WindowHandleWrapper(hWnd)
					If Not windowHandleWrapper.InvokeRequired Then hWndPtr = hWnd
				End If
				Dim logger = LogManager.GetDefaultContextLogger()
				logger.Information("Setting the Parent Window for the Aegis license lock")
				' If this instance already holds a lock, the service is only asked to CheckLock,
				' so a repeated Lock call with another feature applies nothing new.
				If Locked Then
					_coreLicense.CheckLock()
					LogManager.GetDefaultContextLogger().Information("The license is already locked: {Status}", Locked)
				Else
					LogManager.GetDefaultContextLogger().Information("Applying the lock to the license")
					_coreLicense.ParentWindow = hWndPtr.ToInt32
					_coreLicense.ProcessID = processId
					_coreLicense.ApplicationLockLicense(_licenseAddress(feature))
					' Set only after ApplicationLockLicense returns, so a throwing lock attempt
					' never leaves Locked True.
					Locked = True
					LogManager.GetDefaultContextLogger().Information("Locked the license")
				End If
			Catch ex As Exception
				' Any failure, including a failing CheckLock on a held lock, clears the flag, so a
				' later Unlock returns early without calling UnlockLicense.
				Locked = False
				LogManager.GetDefaultContextLogger().Error(ex, "There was an error locking the license")
				Throw _
					New LicenseException(
						$"An error ocurred while initializing the license: {ex.Message}")
			End Try
			LogManager.GetDefaultContextLogger().Information("Lock process complete")
		End Sub

		Public Sub Unlock() Implements Interfaces.IDMLicense.Unlock
			Serilog.Log.ForContext(Of DmLicense).Information("Unlocking the Aegis license using the following: {Status}", Locked)
			If Not Locked Then Exit Sub
			Try
				Serilog.Log.ForContext(Of DmLicense).Information("Unlocking the Aegis license")
				_coreLicense.UnlockLicense()
				Locked = False
			Catch ex As Exception
				Serilog.Log.ForContext(Of DmLicense).Error(ex, "There was an error unlocking the license")
			Finally
				Serilog.Log.ForContext(Of DmLicense).Information("Unlocked the license")
			End Try
		End Sub
	End Class
End Namespace
