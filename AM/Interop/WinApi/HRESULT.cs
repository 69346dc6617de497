namespace AM.Interop.WinApi
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The result code a COM call returns: true only for S_OK, so S_FALSE (for example the end of
    /// a moniker enumeration) and every error read as false.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct HRESULT
    {
        public readonly int Value;

        public HRESULT(int value)
        {
            Value = value;
        }

        public static explicit operator HRESULT(int value) => new HRESULT(value);

        public static implicit operator bool(HRESULT hr) => hr.Value == 0;

        public override string ToString() => "0x" + Value.ToString("X8");
    }
}
