// Example of AM: column names and numbers, R1C1 to A1 in English and German letters, the
// error paths, and what the clipboard holds (run under Xvfb: the clipboard needs a display).
using System;
using AM.Interop.Excel;

static class Program
{
    [STAThread]
    static void Main()
    {
        foreach (var n in new[] { 1, 26, 27, 702, 703 })
        {
            var name = RangeName.GetColumnName(n);
            Console.WriteLine($"GetColumnName({n}) = {name}; GetColumnNumber({name}) = {RangeName.GetColumnNumber(name)}");
        }

        foreach (var (reference, row, col) in new[] { ("R3C28", 'R', 'C'), ("R5", 'R', 'C'), ("C703", 'R', 'C'), ("Z3S28", 'Z', 'S'), ("Z5", 'Z', 'S'), ("S703", 'Z', 'S') })
        {
            Console.WriteLine($"R1C1ToA1({reference}, {row}, {col}) = {RangeName.R1C1ToA1(reference, row, col)}");
        }

        Try("GetColumnName(0)", () => RangeName.GetColumnName(0));
        Try("R1C1ToA1(A1, R, C)", () => RangeName.R1C1ToA1("A1", 'R', 'C'));

        Console.WriteLine($"ClipBoardContainsExcel = {ClipboardLinker.ClipboardLinker.ClipBoardContainsExcel()}");
        Console.WriteLine($"ClipBoardContainsSSGear = {ClipboardLinker.ClipboardLinker.ClipBoardContainsSSGear()}");
    }

    static void Try(string call, Func<string> f)
    {
        try
        {
            Console.WriteLine($"{call} = {f()}");
        }
        catch (Exception ex)
        {
            Console.WriteLine($"{call} throws {ex.GetType().Name}: {ex.Message}");
        }
    }
}
