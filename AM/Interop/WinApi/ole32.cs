namespace AM.Interop.WinApi
{
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    /// <summary>
    /// Wrapper to call ole32.dll functions.
    /// </summary>
    public class ole32
    {
        /// <summary>
        /// Load the object from the stream. The object should implement IComObject.
        /// </summary>
        /// <param name="pStm">the stream.</param>
        /// <param name="riid">the type id.</param>
        /// <param name="ppvObj">the returned object.</param>
        /// <returns>the returned handle.</returns>
        [DllImport("ole32.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
        public static extern HRESULT OleLoadFromStream(
            IStream pStm,
            [In] ref System.Guid riid,
            [Out, MarshalAs(UnmanagedType.IUnknown)] out object ppvObj);

        /// <summary>
        /// Create a bind context.
        /// </summary>
        /// <param name="reserved">must be zero.</param>
        /// <param name="pctx">the returned binding context.</param>
        /// <returns>the returned handle.</returns>
        [DllImport("ole32.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
        public static extern HRESULT CreateBindCtx(
            uint reserved,
            [MarshalAs(UnmanagedType.Interface), Out] out IBindCtx pctx);
    }
}
