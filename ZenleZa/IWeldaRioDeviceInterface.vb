''' <summary>
''' Every operation reports its outcome as a UInt32 status code instead of throwing, so callers must
''' test the returned code before trusting the filled list or RawLabel. Per the contract below, all
''' three events are raised with a null sender, so handlers must take the device identity from the
''' event arguments and cannot use sender.
''' </summary>
Public Interface IWeldaRioDeviceInterface

    ''' <summary>
    ''' Handles device connections.  EventArgs will indicate which device from DeviceShared was connected.
    ''' </summary>
    ''' <param name="sender">this will be null</param>
    ''' <param name="e">contains usb information for the label connected</param>
    ''' <remarks></remarks>
    Event DeviceConnected As EventHandler(Of DeviceConnectionEventArgs)

    ''' <summary>
    ''' Handles device disconnections.  EventArgs will indicate which device from DeviceShared disconnected.
    ''' </summary>
    ''' <param name="sender">this will be null</param>
    ''' <param name="e">contains usb information for the disconnected label</param>
    ''' <remarks></remarks>
    Event DeviceDisconnected As EventHandler(Of DeviceConnectionEventArgs)

    ''' <summary>
    ''' Status updates are sent via this event during long operations.
    ''' </summary>
    ''' <param name="sender">this will be null</param>
    ''' <param name="e">contains a percentage completion and status description</param>
    ''' <remarks></remarks>
    Event UpdateStatus As EventHandler(Of UpdateStatusEventArgs)

    ''' <summary>
    ''' Returns the status of the interface
    ''' </summary>
    ''' <param name="connectedDeviceInfo">Contains the information about each connected device</param>
    ''' <returns>DeviceSharedDeviceStatus enumeration, NoError indicates success</returns>
    ''' <remarks></remarks>
    Function GetDeviceStatus(ByVal connectedDeviceInfo As List(Of ConnectedDeviceInfo)) As UInt32

    ''' <summary>
    ''' Gets the raw data for the specified label if available.  The raw data includes the reader checksum and the label checksum for each block read.
    ''' </summary>
    ''' <param name="labelInfo">specifies which label to get raw data from</param>
    ''' <param name="rawLabel">an instance of the DeviceShared.RawLabel class to be populated with the raw data</param>
    ''' <returns>DeviceSharedDeviceStatus enumeration</returns>
    ''' <remarks></remarks>
    Function GetRawLabel(ByVal labelInfo As LabelInformation, ByRef rawLabel As RawLabel) As UInt32

End Interface
