namespace ExcelManager
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Threading;
    using Microsoft.VisualBasic;
    using ModelMakerEngine;
    using NetOffice.ExcelApi;
    using NetOffice.ExcelApi.Enums;

    /// <summary>
    /// Wraps Excel calls and retries them while COM errors occur, for example while Excel is busy
    /// or editing a cell; also finds cells of a sheet.
    /// </summary>
    public static partial class ExcelTrier
    {
        private const int maxTries = 5;

        /// <summary>Milliseconds, as Thread.Sleep takes them.</summary>
        private const int sleepTime = 500;

        /// <summary>
        /// Calls tFunc, retrying up to maxTries times after a COM error. A failure gives the type's
        /// default (Nothing for references and nullables). When silent, nothing is reported.
        /// </summary>
        public static T tryExcelFunction<T>(Func<T> tFunc, bool askUserIfExcelBusy, bool silent)
        {
            COMException lastComError = null;
            do
            {
                for (int i = 0; i <= maxTries; i++)
                {
                    try
                    {
                        return tFunc();
                    }
                    catch (ObjectDisposedException ex)
                    {
                        if (!silent) Telemetry.SubmitIssue("Tried to act on disposed object. Stack is: " + ex.StackTrace, null);
                        return default(T);
                    }
                    catch (COMException ex)
                    {
                        lastComError = ex;
                        Thread.Sleep(sleepTime);
                    }
                }

                if (lastComError != null && !silent) Telemetry.SubmitIssue("Could not access Excel for some reason: " + lastComError.Message, null);
            }
            while (userWantsToKeepWaiting(askUserIfExcelBusy));

            return default(T);
        }

        /// <summary>True only when the action ran.</summary>
        private static bool tryExcelAction(Action act, bool askUserIfExcelBusy) =>
            tryExcelFunction(() => { act(); return true; }, askUserIfExcelBusy, false);

        private static bool userWantsToKeepWaiting(bool askUser)
        {
            if (!askUser) return false;
            try
            {
                Telemetry.SubmitIssue("Waiting for Excel", null);
                return Interaction.MsgBox("Excel is not responding. It may be busy, showing a dialog box, or waiting for input from you. Do you want Openbox to keep waiting for Excel to respond?", MsgBoxStyle.YesNo, "Openbox") == MsgBoxResult.Yes;
            }
            catch (Exception ex)
            {
                Telemetry.SubmitException(ex, null);
                return false;
            }
        }

        public static string getUserName(Application app) => tryExcelFunction(() => app.UserName, false, true);

        public static Sheets tryGetworksheets(this Workbook bk, bool askUser = false) =>
            bk == null ? null : tryExcelFunction(() => bk.Worksheets, askUser, false);

        /// <summary>The workbook's defined name (compared ignoring case, as Excel does), or null.</summary>
        public static Name tryGetName(this Workbook bk, string name) =>
            bk == null || string.IsNullOrEmpty(name) ? null : tryExcelFunction(() =>
                bk.Names.Cast<Name>().FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase)), false, false);

        public static bool? tryGetDisplayAlerts(this Application app, bool askUser) => tryExcelFunction<bool?>(() => app.DisplayAlerts, askUser, false);

        public static bool? tryGetUpdating(this Application app, bool askUser) => tryExcelFunction<bool?>(() => app.ScreenUpdating, askUser, false);

        public static XlCalculation? tryGetCalculation(this Application app, bool askUser) => tryExcelFunction<XlCalculation?>(() => app.Calculation, askUser, false);

        public static bool trySetDisplayAlerts(this Application app, bool value, bool askUser) => tryExcelAction(() => app.DisplayAlerts = value, askUser);

        public static bool TrySetUpdating(this Application app, bool value) => tryExcelAction(() => app.ScreenUpdating = value, false);

        public static bool trySetCalculation(this Application app, XlCalculation value) => tryExcelAction(() => app.Calculation = value, false);

        /// <summary>Deletes the sheet; with suppressAlerts Excel's confirmation is switched off meanwhile.</summary>
        public static bool TryDeleteSheet(this Worksheet sheet, bool suppressAlerts) => deleteSheet(sheet?.Application, () => sheet.Delete(), suppressAlerts);

        public static bool TryDeleteSheet(this Chart chart, bool suppressAlerts) => deleteSheet(chart?.Application, () => chart.Delete(), suppressAlerts);

        private static bool deleteSheet(Application app, Action delete, bool suppressAlerts)
        {
            if (app == null) return false;
            bool alerts = app.tryGetDisplayAlerts(false) ?? true;
            if (suppressAlerts) app.trySetDisplayAlerts(false, false);
            try
            {
                return tryExcelAction(delete, false);
            }
            finally
            {
                if (suppressAlerts) app.trySetDisplayAlerts(alerts, false);
            }
        }

        /// <summary>The cells of the sheet that hold formulas, or null when it has none.</summary>
        public static Range GetFormulaCellsOnSheet(Worksheet sheet)
        {
            var used = sheet == null ? null : tryExcelFunction(() => sheet.UsedRange, false, false);
            try
            {
                return used?.SpecialCells(XlCellType.xlCellTypeFormulas);
            }
            catch (COMException)
            {
                // Excel's answer when the sheet holds no formula ("No cells were found"), so not retried.
                return null;
            }
        }

        /// <summary>Each cell of the range for which the condition holds; none for a null range.</summary>
        public static IEnumerable<Range> GetCellsMatchingCondition(Range cells, Func<Range, bool> condition)
        {
            var found = new List<Range>();
            if (cells == null) return found;
            foreach (Range cell in cells)
            {
                if (tryExcelFunction(() => condition(cell), false, false)) found.Add(cell);
            }

            return found;
        }
    }
}
