/*
 * Links a formula call in a worksheet cell to a project line item and to the Excel name that
 * stands for it. Each constructor takes the call's argument list from an Irony parse tree. The
 * first argument gives LineItemName, and an optional second argument picks array elements or
 * extends the name. The literal constructor reads token text as written. The two project
 * constructors instead evaluate the first argument against an interop or SpreadsheetGear cell,
 * then look the result up with FindEqnNodeByName.
 */
using ModelMakerEngine;
using System;

namespace Dashboards
{
	public class DRATAREXValueLink
	{
		/// <summary>
		/// Reads argument text literally with no evaluation; with a second argument,
		/// NamedRangeEquiv becomes LineItemName, a dot, then the cleaned second token.
		/// </summary>
		internal DRATAREXValueLink(Irony.Parsing.ParseTreeNode udfNode, NetOffice.ExcelApi.Range range)
		{
			if (udfNode == null) { throw new ArgumentNullException(nameof(udfNode)); }
			if (range == null) { throw new ArgumentNullException(nameof(range)); }
			// The call's second child must be the argument list; any other node type throws, with
			// that type as the message.
			var args = udfNode?.ChildNodes[1];
			if (XLParser.ExcelFormulaParser.Type(args) != "Arguments")
			{
				throw new InvalidOperationException(XLParser.ExcelFormulaParser.Type(args));
			}
			LineItemName = getUltimateToken(args.ChildNodes[0]).Trim('"');

			if (args.ChildNodes.Count > 1)
			{
				NamedRangeEquiv = LineItemName + "." + namedRangeHelper
					.ReplaceInvalidNameCharsWithUnderscore(getUltimateToken(args.ChildNodes[1]).Trim('"'));
			}
			else
			{
				NamedRangeEquiv = LineItemName;
			}
		}

		internal DRATAREXValueLink(IProject proj,
			Irony.Parsing.ParseTreeNode pNode,
			NetOffice.ExcelApi.Range cell)
		{
			if (proj == null) { throw new ArgumentNullException(nameof(proj)); }
			if (pNode == null) { throw new ArgumentNullException(nameof(pNode)); }
			Cell = cell ?? throw new ArgumentNullException(nameof(cell));
			var udfNode = DashboardHandler.findDRATAREXValuesUDF(pNode);
			var args = udfNode?.ChildNodes[1];
			if (XLParser.ExcelFormulaParser.Type(args) != "Arguments")
			{
				throw new InvalidOperationException(XLParser.ExcelFormulaParser.Type(args));
			}

			// Evaluates the first argument and uses its text as the line item name.
			LineItemName = evaluateDRATAREXValuesArg(args.ChildNodes[0], cell);
			var sourceNode = proj.FindEqnNodeByName(LineItemName, false);
			// With no matching equation node the constructor stops here, leaving ArrayElements and
			// NamedRangeEquiv null.
			if (sourceNode == null) { return; }

			if (args.ChildNodes.Count > 1)
			{
				ArrayElements = tryGetElementsFromString(sourceNode, args.ChildNodes[1]);
			}

			// ArrayElements is still null when there was no second argument or it could not be
			// parsed, so the node's single name is used.
			if (ArrayElements == null)
			{
				NamedRangeEquiv = sourceNode.ExcelNameName;
			}
			else
			{
				NamedRangeEquiv = sourceNode.ExcelNameNames[ArrayElements];
			}
		}

		private string evaluateDRATAREXValuesArg(Irony.Parsing.ParseTreeNode args, NetOffice.ExcelApi.Range cell)
		{
			var formulaChunk = XLParser.ExcelFormulaParser.Print(args);
			var ws = cell.Worksheet;
			var wb = ws.Parent as NetOffice.ExcelApi.Workbook;
			// Both are activated first because Application.Evaluate resolves unqualified
			// references against the active sheet.
			wb.Activate();
			ws.Activate();
			return cell.Application.Evaluate(formulaChunk).ToString();
		}

		private string evaluateDRATAREXValuesArg(Irony.Parsing.ParseTreeNode args, SpreadsheetGear.IRange cell)
		{
			if (args == null) { throw new ArgumentNullException(nameof(args)); }
			if (cell == null) { throw new ArgumentNullException(nameof(cell)); }
			var formulaChunk = XLParser.ExcelFormulaParser.Print(args);
			var ws = cell.Worksheet;
			object ret;
			try
			{
				ret = ws.EvaluateValue(formulaChunk);
			}
			catch (Exception ex)
			{
				Telemetry.SubmitException(ex, null);
				if (string.IsNullOrEmpty(formulaChunk))
				{
					Telemetry.SubmitIssue("Could not parse args", null);
				}
				else
				{
					Telemetry.SubmitIssue("Could not evaluate " + formulaChunk, null);
				}
				// Failures go to telemetry and give an empty name instead of an exception, so the
				// caller then looks up "".
				return "";
			}
			if (ret == null) { return ""; }
			return ret.ToString();
		}

		internal DRATAREXValueLink(IProject proj,
			Irony.Parsing.ParseTreeNode pNode,
			SpreadsheetGear.IRange cell)
		{
			if (proj == null) { throw new ArgumentNullException(nameof(proj)); }
			if (pNode == null) { throw new ArgumentNullException(nameof(pNode)); }
			Cell = cell ?? throw new ArgumentNullException(nameof(cell));
			var udfNode = DashboardHandler.findDRATAREXValuesUDF(pNode);
			var args = udfNode?.ChildNodes[1];
			if (XLParser.ExcelFormulaParser.Type(args) != "Arguments")
			{
				throw new InvalidOperationException(XLParser.ExcelFormulaParser.Type(args));
			}

			// Unlike the interop overload, this one does not return on a missing node and never
			// sets NamedRangeEquiv.
			LineItemName = evaluateDRATAREXValuesArg(args.ChildNodes[0], cell);
			var sourceNode = proj.FindEqnNodeByName(LineItemName, false);
			if (args.ChildNodes.Count > 1)
			{
				ArrayElements = tryGetElementsFromString(sourceNode, args.ChildNodes[1]);
			}
		}

		/// <summary>
		/// Element text that raises either caught exception gives null, which callers treat as "no
		/// elements".
		/// </summary>
		private static MMElements tryGetElementsFromString(IEquationNode projNode, Irony.Parsing.ParseTreeNode elemArg)
		{
			try
			{
				return MMElements.FromString(projNode, getUltimateToken(elemArg));
			}
			catch (ArgumentOutOfRangeException)
			{
				return null;
			}
			catch (NullReferenceException)
			{
				return null;
			}
		}

		/// <summary>
		/// Follows first children down to the first node with token text and strips its quotes, so
		/// a chain ending in "East" gives East; a leaf with no text gives "".
		/// </summary>
		private static string getUltimateToken(Irony.Parsing.ParseTreeNode parseTreeNode)
		{
			if (!string.IsNullOrEmpty(parseTreeNode.Token?.Text))
			{
				return parseTreeNode.Token.Text.Trim('"');
			}
			else if (parseTreeNode.ChildNodes.Count == 0)
			{
				return "";
			}
			else
			{
				return getUltimateToken(parseTreeNode.ChildNodes[0]);
			}
		}

		/// <summary>
		/// Holds an interop Range or a SpreadsheetGear IRange, hence object; the literal
		/// constructor leaves it null.
		/// </summary>
		public object Cell { get; private set; }
		public string LineItemName { get; private set; }
		public MMElements ArrayElements { get; private set; }
		public string NamedRangeEquiv { get; private set; }
	}
}
