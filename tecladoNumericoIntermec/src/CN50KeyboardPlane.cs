using System;
using System.Runtime.InteropServices;
namespace tecladoNumericoIntermec
{
  
  public class CN50KeyboardPlane
  {
    private const int FILE_DEVICE_UNKNOWN = 0x00000022;
    private const int FILE_ANY_ACCESS = 0;
    private const int METHOD_BUFFERED = 0;
    private const string KEYPAD_DEVICE_NAME = "KBD1:";

    /// <summary>
    /// Built like the standard CTL_CODE macro: device type in bits 16+, access in bits 14-15,
    /// function in bits 2-13, method in bits 0-1. For example, 0x22 &lt;&lt; 16 | 0x100 &lt;&lt; 2
    /// = 0x00220400.
    /// </summary>
    private const int IOCTL_SET_VK_KEYDOWN = ((FILE_DEVICE_UNKNOWN) << 16) | ((FILE_ANY_ACCESS) << 14) | ((0x100) << 2) | (METHOD_BUFFERED);
    private const int IOCTL_SET_VK_KEYUP = ((FILE_DEVICE_UNKNOWN) << 16) | ((FILE_ANY_ACCESS) << 14) | ((0x101) << 2) | (METHOD_BUFFERED);
    /// <summary>
    /// Function 0x802 gives 0x22 &lt;&lt; 16 | 0x802 &lt;&lt; 2 = 0x00222008.
    /// </summary>
    private const int IOCTL_KPD_GET_INPUT_PLANE = ((FILE_DEVICE_UNKNOWN) << 16) | ((FILE_ANY_ACCESS) << 14) | ((0x802) << 2) | (METHOD_BUFFERED);
    
    // Device management API functions
    /// <summary>
    /// Ask the device driver to create the Device.
    /// The Source of this function is in the Win32 Consumer API.
    /// </summary>
    /// <param name="lpFileName">Name of the device to try to open. </param>
    /// <param name="dwDesiredAccess">Requested access. 0 indicates that no access is requested.</param>
    /// <param name="dwShareMode">File share mode.  0 indicates no file sharing is allowed.</param>
    /// <param name="lpSecurityAttributes">Security attributes.  Not used. </param>
    /// <param name="dwCreationDisposition">Number that indicates how device is to be opened.  
    /// If this parameter does not contain OPEN_EXISTING, it will be ignored, as that is all that this 
    ///function supports. </param>
    /// <param name="dwFlagsAndAttributes">Not used. </param>
    /// <param name="hTemplateFile">Not used. </param>
    /// <returns>
    /// If the function succeeds, the return value is an open handle to the specified device.
    /// This handle will have the access requested and be opened for overlapped I/O, if supported by the device.
    /// 
    /// If the function fails, the return value is INVALID_HANDLE_VALUE. </returns>
    [DllImport("coredll", EntryPoint = "CreateFile", SetLastError = true)]
    internal static extern int CreateFile(
    string lpFileName,
    uint dwDesiredAccess,
    uint dwShareMode,
    IntPtr lpSecurityAttributes,
    uint dwCreationDisposition,
    uint dwFlagsAndAttributes,
    IntPtr hTemplateFile);
    /// <summary>
    /// Closes an open object handle. 
    /// </summary>
    /// <param name="Handle">Open handle to object.  Usually from CreateFile function.</param>
    /// <returns>True if successful, False otherwise.</returns>
    [DllImport("coredll", EntryPoint = "CloseHandle", SetLastError = true)]
    internal static extern bool CloseHandle(int Handle);
    /// <summary>
    /// Sends a control code directly to a specified device driver, causing the corresponding device to perform the corresponding action.
    /// </summary>
    /// <param name="hDevice">Handle to the device. The CreateFile function returns this handle.</param>
    /// <param name="dwIoControlCode">Control code for operation. This value identifies the specific operation to be performed 
    /// and the type of device on which to perform it.</param>
    /// <param name="lpInBuffer">Pointer to the input buffer that contains the data required to perform the operation. 
    /// This parameter can be NULL if the dwIoControlCode parameter specifies an operation 
    /// that does not require input data.</param>
    /// <param name="nInBufferSize">Size of the input buffer, in bytes.</param>
    /// <param name="lpOutBuffer">Pointer to the output buffer that is to receive the data returned by the operation. 
    /// This parameter can be NULL if the dwIoControlCode parameter specifies an operation 
    /// that does not return data.</param>
    /// <param name="nOutBufferSize">Size of the output buffer, in bytes.</param>
    /// <param name="lpBytesReturned">Pointer to a 32-bit variable that receives the size, in bytes, 
    /// of the data stored into the output buffer. If the output buffer is too small to 
    /// receive any data, the call fails, lpBytesReturned is zero, and GetLastError returns
    /// ERROR_INSUFFICIENT_BUFFER.</param>
    /// <param name="lpOverlapped">Ignored.</param>
    /// <returns>If successful, return True.
    /// If unsuccessful, return False</returns>
    [DllImport("coredll.dll", EntryPoint = "DeviceIoControl", SetLastError = true)]
    internal static extern int DeviceIoControl(
                int hDevice,
                int dwIoControlCode,
                byte[] lpInBuffer,
                int nInBufferSize,
                byte[] lpOutBuffer,
                int nOutBufferSize,
                ref int lpBytesReturned,
                IntPtr lpOverlapped);

    /// <summary>
    /// Keyboard input planes.
    /// </summary>
    public enum KeyBoardPlanes 
    {
      /// <summary>
      /// The numeric values must match the byte the driver writes for IOCTL_KPD_GET_INPUT_PLANE.
      /// GetCurrentPlane casts that byte straight into this enum.
      /// </summary>
      Normal = 0x00,
      SP1 = 0x01,
      SP2 = 0x02,
      /// <summary>
      /// Returned by GetCurrentPlane when the device cannot be opened or the query fails.
      /// </summary>
      Unknown = 0xFF
    }  

    /// <summary>
    /// This method changes keyboard Plane.
    /// </summary>
    public static void ToggleKeyboardPlane()
    {
      byte[] buffOut = new byte[1];
      buffOut[0] = 153; // virtual key 153 equals Fn key
      int bytesout = 0;

      // A creation disposition of 0 and access of 0 are passed as is. CreateFile returns
      // INVALID_HANDLE_VALUE (-1) on failure, which is checked next.
      int hDevice = CreateFile(KEYPAD_DEVICE_NAME, 0x0, 0, IntPtr.Zero, 0, 0, IntPtr.Zero);

      // If the device cannot be opened, no key is sent and the method returns silently.
      if (hDevice != -1)
      {
        // 2 calls to simulate pressing Fn key
        DeviceIoControl(hDevice, IOCTL_SET_VK_KEYDOWN, buffOut, 1, null, 0, ref bytesout, IntPtr.Zero);
        // Key-up must follow key-down with the same virtual key, or the driver may treat Fn as
        // still held. The results of both calls are not checked.
        DeviceIoControl(hDevice, IOCTL_SET_VK_KEYUP, buffOut, 1, null, 0, ref bytesout, IntPtr.Zero);
        // close handle opened by function CreateFile
        CloseHandle(hDevice);
      }
    }

    public static KeyBoardPlanes GetCurrentPlane()
    {
      KeyBoardPlanes currentPlane = KeyBoardPlanes.Unknown;
      byte[] buffOut = new byte[4];
      int bytesout = 0;
      int res = 0;
      
      int hDevice = CreateFile(KEYPAD_DEVICE_NAME, 0x0, 0, IntPtr.Zero, 0, 0, IntPtr.Zero);
      
      if (hDevice != -1)
      {
        // DeviceIoControl returns nonzero on success. On failure buffOut stays zeroed, so the
        // result is not used and Unknown is kept.
        res = DeviceIoControl(hDevice, IOCTL_KPD_GET_INPUT_PLANE, null, 0, buffOut, 4, ref bytesout, IntPtr.Zero);
        if (res != 0)
          {
            // Only the low byte of the 4-byte output is read. A byte not listed in KeyBoardPlanes
            // still casts into the enum without error.
            currentPlane = (KeyBoardPlanes)buffOut[0];
          }
        // close handle opened by function CreateFile
        CloseHandle(hDevice);
      }
      return currentPlane;
    }
    
    /// <summary>
    /// Invokes ToggleKeyboardPlane method until the wished plane is set.
    /// </summary>
    public static KeyBoardPlanes KeyBoardPlane
    {
      set
      {
        // Unknown comes back both when the device cannot be opened and when the query fails. In
        // that case the loop still sends presses until a read repeats Unknown.
        KeyBoardPlanes initialPlane = GetCurrentPlane();
        KeyBoardPlanes currentPlane = initialPlane;
        // Loops until the driver reports the wanted plane. Each pass sends one Fn press and
        // re-reads the plane. It stops early once the plane comes back to where it started, so an
        // unreachable value (such as Unknown) costs at most one full cycle.
        while (currentPlane != value)
        {
          ToggleKeyboardPlane();
          currentPlane = GetCurrentPlane();
          // Without this check, a failed read or an unreachable target would loop forever. If
          // GetCurrentPlane fails on the first read and again after a toggle, both reads are
          // Unknown and this break fires after one press.
          if (currentPlane == initialPlane) break;
        }

      }
    }

  }

}
