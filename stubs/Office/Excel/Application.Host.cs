// Host's addition to the Excel stand-in (stubs/ExcelHost): what Excel tells of its selection and separators.
namespace NetOffice.ExcelApi
{
    public partial class Application
    {
        /// <summary>The selected range; the host's "select" command sets it.</summary>
        public object Selection { get; set; }
        public bool UseSystemSeparators { get; set; } = true;
    }
}
