namespace Win32
{
    /// <summary>
    /// The Windows system error codes, by name, that a failing call leaves as its last error.
    /// </summary>
    public class LastError
    {
        public enum Code
        {
            Success = 0,
            InvalidFunction = 1,
            FileNotFound = 2,
            PathNotFound = 3,
            TooManyOpenFiles = 4,
            AccessDenied = 5,
            InvalidHandle = 6,
            NotEnoughMemory = 8,
            InvalidData = 13,
            OutOfMemory = 14,
            InvalidDrive = 15,
            NotReady = 21,
            WriteFault = 29,
            ReadFault = 30,
            GenFailure = 31,
            SharingViolation = 32,
            HandleEof = 38,
            NotSupported = 50,
            FileExists = 80,
            InvalidParameter = 87,
            BrokenPipe = 109,
            InsufficientBuffer = 122,
            InvalidName = 123,
            AlreadyExists = 183,
            MoreData = 234,
            WaitTimeout = 258,
            OperationAborted = 995,
            IoIncomplete = 996,
            IoPending = 997,
            NoAccess = 998,
            DeviceNotConnected = 1167,
            Timeout = 1460
        }
    }
}
