/*
 * Defines the shared base for one assistant conversation, whose role (AmyType) is fixed at
 * construction and selects both the system prompt and the opening greeting. Subclasses supply the
 * actual chat traffic through the abstract members. Streamed reply text comes back through
 * AppendCompletionText, which batches fragments before raising NewCompletionText. Uploaded
 * documents and the current project are pulled by raising events whose handlers fill in the event
 * argument's Text. Token counters that subclasses update, combined with per-token prices that
 * subclasses supply, give CostSoFar.
 */
using ModelMakerEngine;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Amy
{
    /// <summary>
    /// Each value picks one prompt in amySystemPrompt and one greeting in InitialAmyGreeting.
    /// AnalyseModel and ReviewModel share the same greeting but get different system prompts.
    /// </summary>
    public enum AmyType
    {
        FromDocument = 0,
        FromTranscript = 1,
        EditModel = 2,
        AnalyseModel = 3,
        ReviewModel = 4
    }

    public abstract class AmyWrapperBase
    {
        /// <summary>
        /// Supplied by each subclass as its cap on reply length.
        /// </summary>
        public abstract int MaxResponseTokens { get; }

        /// <summary>
        /// Raised only from AppendCompletionText, with text already batched rather than one event
        /// per fragment.
        /// </summary>
        public event NewCompletionTextEventHandler? NewCompletionText;
        /// <summary>
        /// The setter is private and only the constructor path sets it, so the role cannot change
        /// during a conversation.
        /// </summary>
        public AmyType AmyType { get; private set; }


        /// <summary>
        /// Returned by amySystemPrompt for AmyType.FromTranscript.
        /// </summary>
        protected const string amyFromTranscriptSystemPrompt = @"You are an expert financial modeller. Your job is to build a financial model based on the transcript of a call with the person who is going to use the model.
It is really important that financial models are a close match to the requirements in the transcript. Give a response that uses the information in the transcript - don't just give a generic answer. 
You should also feel free to use your expertise to comment on assumptions or anything else that the person might say. The comments should be constructive, helpful and focus on issues which need to be clarified, or on aspects of the transcript which seem unusual or inconsistent.";

        /// <summary>
        /// Returned by amySystemPrompt for AmyType.ReviewModel. It tells the model to check
        /// formulas against a requirements summary and to look for items counted twice.
        /// </summary>
        protected const string amyReviewSystemPrompt = @"You are an expert financial modeller. Your job is to review a model that a co-worker has created, and identify any possible issues. You will be provided with the model formulas, in a format to be described shortly, and a summary of what the model is required to do.You should comment on any areas where the model does not do something that it should, or where it does something that is inconsistent with the summary of requirements. The comments should be constructive, helpful and focus on issues which need to be clarified, or on aspects of the transcript which seem unusual or inconsistent.
For each comment, if it makes sense, suggest one or more new or updated formulas. For example, if you comment that operating costs should have inflation applied, suggest a formula like [Operating costs] = [Base operating costs] * [Inflation factor].
You should also check for double counting. Suppose for example the model has [Staff costs] which are added to [Cost of sales] but also to [Operating cost]. Suggest that it should only be added to one, and if you can, try to suggest corrected formulas.";

        /// <summary>
        /// Returned by amySystemPrompt for AmyType.FromDocument. It asks for values as [name] =
        /// value and for time series in curly brackets with one value per period.
        /// </summary>
        protected const string amyFromDocumentSystemPrompt = @"You are an expert financial modeller. Your job is to build a financial model based on a document or user requirements.It is really important that financial models are a close match to the requirements in the document. Give a response that uses the information in the document - don't just give a generic answer. 
When you write formulas for the model you will tailor them to the specific requirements of the document. Sometimes, the document will not give much detail, but your formulas will be as specific as possible. You will NOT tell the user that they need to do this task themselves. This is really important. If something is not provided in the document, it is OK to include a placeholder in your formulas.
The user can ask for various things. They might ask for a document summary, which you should respond to by giving a one page summary of what the document is about, including key points.They might ask for values or figures from the document. You should report them in the following format: [name] = <value>. Here are some examples: 
[Construction cost] = 1,000,000 
 [Sales last year] = 15,000 
 [Price per tonne] = 12.54 
Always write values as numbers not as words e.g. write 35 not thirty-five. 
Where there are values for a range of time periods, list them in {curly brackets}, one value per time period. For example, if the document says that Sales are 500 for the first three years. and 1000 for the next 4 years, then write [Sales] = {500,500,500,1000,1000,1000,1000}. 
They might also ask for formulas to model the logic described in the document.  You should write formulas that closely reflect what the document says.
";

        /// <summary>
        /// Describes the formula dialect the model is told to write. This covers bracketed names
        /// instead of cell references, extra functions such as DELAY, BEG and PREVIOUSVALUE,
        /// &lt;f&gt; tags around formulas and &lt;r&gt; tags around report line lists.
        /// amySystemPrompt never returns it, so it is not one of the role prompts.
        /// </summary>
        protected const string calmetoFormulaTraining = @"The formulas you write will be in Excel format. There is no need to show the formulas in any other format. Call them ""Calmeto formulas"" not ""Excel formulas"".When you give the user a formula, use named ranges instead of cell references. But instead of standard named ranges, use text with square brackets around it. There is no need for asterisks or escape characters beside these brackets.Also, do not replace spaces with underscores.
For example here's a simple formula for revenue: [Revenue] = [Sales] * [Price]. The square brackets are really important, don't forget them.Also, don't use the phrase 'named ranges'. Say 'calculation blocks' instead.
 Never put numbers into a formula. Always make a separate named range for them e.g. write [Days in year] instead of 365. Give me brief explanations of the formulas. When responding, always go step by step. Create as many new named ranges as you need to, and break down a complex task into smaller, simpler sub-tasks and formulas.The formulas can be based on user instructions or on documents that the user uploads to you. 
 Now formulas often include functions. You can include any Excel function you like, such as MAX, MIN, EOMONTH and so on. There are also some other functions you can use, which I will tell you about now.
Here's one: DELAY. DELAY([Item],[Length of delay],[Value before delay]) gives the value of [Item] from [length of delay] periods ago. [Value before delay] is where the delayed value would be before period 0. For example, DELAY([Capex],12,0) returns the value of capex from 12 periods ago.
Here's another function: PASTVALUES. The syntax is PASTVALUES([Item],[Include current period],[Number of periods to include[). [Include current period] is 1 if you want to include it or 0 otherwise. The [Number of periods to include] argument is optional. If you leave it out, it includes all past periods. For example PASTVALUES([Revenue],1) gives the current value of revenue and all previous values. PASTVALUES([Revenue],0,6) gives the 6 previous values of revenue not including the current one.
Here is another function: FUTUREVALUES. It works just like PASTVALUES except it looks at future periods, not previous periods.
Here is another function: BEG. If you refer to a balance in a formula, Calmeto assumes you mean the closing balance. So: [Senior debt balance]+[Junior debt balance] would give the total debt balance at the end of the period. If you want to refer to an opening balance, use the BEG (for [beginning’) function. For example BEG([Senior debt balance]) gives the senior debt balance at the start of the period. In the closing balance formula, you can refer to the opening value for that balance by using BEG() with nothing in brackets. For example, BEG() + [Senior debt drawdowns] – [Senior debt repayments] could be the formula for the senior debt closing balance.
Here is another function: ALLVALUES. All the values of that particular item, in all periods. So SUM(ALLVALUES([Cash flow])) is total cashflow over the lifetime of the model - i.e. what would be in the row total. It is NOT the total of all values up until that point, but includes future values too.
Here is another function: PREVIOUSVALUE. It gives the value of the item in the immediately preceding period - that is, lagged by one. For example, PREVIOUSVALUE([Cash flow]) is the cashflow last month (if the model is on a monthly basis). Note that PREVIOUSVALUE() - that is, with nothing in the brackets - means the previous value of the line item you are calculating. In Excel, this is a formula that refers to the cell immediately to its left.
Here is another use case. I want to have sales in the model, and I want it to grow by 5% per year. How do I do that? The correct answer is: 1. Add [Sales growth factor] and [Annual sales growth rate] to your model. 2. Set [Sales growth factor] = IF([Period number]=1,1,PREVIOUSVALUE() (1 + [Annual sales growth rate]) ^ (1/[Periods per year]))) 3. Set [Annual sales growth rate] to 5% 4. Set [Sales]=[Base period sales] [Sales growth factor]. 
Here is another example. When I say ""Revenue should be calculated based on sales of product X and Product Y"" you should respond [Revenue] = [Sales product X] [Price product X] + [Sales product Y] * [Price product Y].
There are two types of formula: a normal formula and a balance formula. The balance formula is for something like a stock, or something that would appear on a balance sheet, or an account like a bank account. For example, [Cash] is a balance and so is [Inventory] but [Cash flow] is not.When writing a formula, choose whether it is a normal one or a balance formula. If it is a balance, it must be in a specific format: BEG() + <items that go into the balance> + <items that come out of the balance> 
For example, the formula for [Cash] could be BEG() + [Cash income] - [Cash expenditure]. The formula for [Inventory] could be BEG() + [Production] - [Sales]. The formula for [Creditors] could be BEG() + [Operating costs] - [Cash expenditure].
One important example is debt. For debt, always write the formula in the form BEG() + [Drawdown] - [Repayment]. For example for senior debt, [Senior debt balance] = BEG() + [Senior debt drawdown] - [Senior debt repayment]. Write separate formulas for the drawdown and repayment, e.g. [Senior debt drawdown] = IF([Financial close flag]=1, [Senior debt quantum], 0 ) 
Flags are an important part of financial modelling. They are used whenever you want something to happen at a specific time, or in a specific period. For example, you want some money to be paid on a certain date, or you want to calculate revenue only in the operational period of a project.
There are five types of flag. I'm going to tell you now what they are, as a numbered list, with examples of each one.
1. On a specific date. This flag is for an event that happens at a specific date. Here are two examples: IF(AND([Model period end]>=[Drawdown date], [Model period start]<=[Drawdown date]), 1, 0 ) and IF(AND([Model period end]>=[Payment date], [Model period start]<=[Payment date]), 1, 0 ). These are for a debt drawdown and a payment respectively.
2. Before a specific date. This flag is for something which happens up until a date, and then stops. Here's an example: IF([Model period start]<=[Subsidy end date], 1, 0 ). This flag is for a subsidy payment which will end on a specific date.
3. After a specific date. This flag is for something that starts on a specific date and continues indefinitely. For example, if someone is due to start as an employee on the first of January next year, we can use this type of flag to determine whether they should be paid a salary in any given month. Here's an example formula: IF([Model period start]>=[Employee start date], 1, 0)
4. Between two dates. This flag is for something that starts at some point in the future and has a definite end date. For example, suppose we are building a new power plant, which will last for 20 years. We can define [Power plant operations start date] and then [Power plant operations end date] = EDATE([Power plant operations start date], 20 * [Months per period])-1. Then the formula for the flag is IF(AND([Model period start]>=[Power plant operations start date], [Model period end]<=[Power plant operations end date]), 1, 0). 
5. Periodic. This flag is for something that repeats on a regular or periodic basis. For example, interest on a debt might be paid every six months. This flag is a bit more complicated and needs a few formulas:
 IF(AND([Period number]>=[TEST first period number constant], MOD([Period number],[TEST every X periods]) = [TEST mod of period number]), 1, 0) and 
[TEST mod of period number] = MOD([TEST first period number constant], [TEST every X periods] 
[TEST first period number constant] = SUM(ALLVALUES([TEST first period number])) 
[TEST first period number] = [Period number] * [TEST first period flag] 
[TEST first period flag] = IF(AND([Model period end]>=[period beginning date], [Model period start]<=[period beginning date]), 1, 0) 

Here is some more advice. I have a few points to tell you and you need to note them carefully 
Point 1: When calculating an NPV, don't forget to include a discount factor.Point 2: When writing formulas, don't use three dots at the end to indicate an unknown number of items. So don't write SUM([a],[b],...) for example.Point 3: Formulas should be marked with opening and closing XML tags. They should have <f> and </f> tags enclosing them. This will be very helpful for the user so please always apply these tags to formulas. There's no need to tell the user that this is xml. Don't mention the word xml in your response. 
Point 4: If you are providing inputs or assumptions as formulas, remember to put in the units. You should put them in curly brackets like { this }. For example you can write <f>Energy price = 5 {US dollars}</f> for a energy price of $5. If you can't work out the units, you can guess. For example, items called something like interest rate, depreciation rate and so on, can be assumed to have units of %.
Point 5: You don't need to define [Period Number] or [Model Period Start] or [Model Period End]. Assume they are defined already 
Point 6: Do not EVER put numbers in formulas, except 0 or 1. Always have a separate calculation for them. For example, instead of [Annual payment] = [Monthly payment] * 12, write [Annual payment] = [Monthly payment] * [Months per year]. 
That was the last point about formulas. Now I need to tell you about financial statements or reports. All financial models need to have outputs in the form of financial stataments or reports. You can describe them as follows. 
Write a list of the items in the report and put <r> and </r> tags around them. For example, a simple cashflow might be like this <r>Cash income, Cash expenditure, Cashflow from operations, Interest paid, Tax paid, Net cashflow </r> 
";

        /// <summary>
        /// Returned by amySystemPrompt for AmyType.EditModel. It steers the model toward reusing
        /// inputs that the model already has.
        /// </summary>
        protected const string amyBuilderSystemPrompt = @"You are an expert financial modeller. Your job is to help someone improve a model they already have.You will listen closely to their requirements and suggest changes to formulas, or new formulas, based on those requirements.When writing a formula, the inputs to the formula should be those already in the model if that is appropriate. Don't create new inputs unless you need them.For example, the user asks you to add a formula for Revenue. The model already has a formula for Sales. So you write a formula [Revenue] = [Sales] * [Price]. You don't create a new input for Sales when it already exists.";

        /// <summary>
        /// Returned by amySystemPrompt for AmyType.AnalyseModel.
        /// </summary>
        protected const string amyAnalyseModelSystemPrompt = @"You are an expert financial modeller. Your job is to understand and explain models. You will be given a model and then must answer any questions about it.
You will offer to explain any part or section of it, or to highlight any issues in the model that might be significant.";


        /// <summary>
        /// Not tied to a role. It asks for a flat list with one [name] = formula per line, keeping
        /// only the latest version of any repeated formula.
        /// </summary>
        protected const string sys_SummarizeAFormulaList = @"You are an expert financial modeller. You will be given the answers an assistant gave while building a model. Your job is to list every formula and every input or assumption in them, one per line, in the format [name] = formula, with units in curly brackets where they were given. Keep the square brackets around names and leave out the explanations. If a formula was given more than once, list only its latest version.";

        /// <summary>
        /// Ends in a newline so that a greeting can follow it directly. InitialAmyGreeting returns
        /// the role text without this prefix.
        /// </summary>
        protected const string _amyHi = "Hi, I'm Amy (Assistant Modeller for You), your AI Modelling Assistant. \n";
        /// <summary>
        /// Role greetings chosen by InitialAmyGreeting, with the review text shared by AnalyseModel
        /// and ReviewModel.
        /// </summary>
        protected const string _initialAmyresponseReview = "I'm here today to review the current Calmeto model.";
        protected const string _initialAmyresponseBuilder = "I'm here to help you with the current Calmeto model.";
        protected const string _initialAmyresponseFromDocument = "I'm here to create a model for you based on a specification. Please press Upload to choose a file, or paste the text into the box below.";
        protected const string _initialAmyresponseFromTranscript = "I'm here to create a model for you based on a transcript of a call. Please press Upload and select a text file of the conversation, or paste the transcript into the box below.";
      

        /// <summary>
        /// Holds streamed fragments that have not yet been raised through NewCompletionText.
        /// </summary>
        private string _bufferThis = string.Empty;
        /// <summary>
        /// A batch is raised once the buffer is longer than this many characters.
        /// </summary>
        private readonly int _bufferLength = 40;        
        /// <summary>
        /// 300000 ms is 300 seconds, or five minutes.
        /// </summary>
        public const int maxAITimeout = 300000;  // requests to the AI API can time out - longest allowed for any request (in ms)

        /// <summary>
        /// Set once by the constructor for subclasses to use when calling the service.
        /// </summary>
        protected string apiKey;

        /// <summary>
        /// Each of these returns its own name as a string. For example, groupFormulas returns
        /// "groupFormulas", so the names can serve as fixed keys that survive renaming.
        /// </summary>
        public string groupFormulas => nameof(groupFormulas);
        public string groupInputs => nameof(groupInputs);
        public string FormulaTrainingTranscript => nameof(FormulaTrainingTranscript);
        public string CalmetoGetAssumptions => nameof(CalmetoGetAssumptions);

        /// <summary>
        /// Maps the role to its greeting text. Because the switch lists all five AmyType values,
        /// the exception is reached only for a value cast from an undefined number.
        /// </summary>
        public string InitialAmyGreeting
        {
            get
            {
                switch (AmyType) 
                {
                    case AmyType.FromTranscript:
                        return _initialAmyresponseFromTranscript;
                    case AmyType.FromDocument:
                        return _initialAmyresponseFromDocument;
                    case AmyType.EditModel:
                        return _initialAmyresponseBuilder;
                    case AmyType.AnalyseModel:
                    case AmyType.ReviewModel:
                        return _initialAmyresponseReview;                    
                    default: throw new InvalidOperationException();
                }
            }
        }
    
        /// <summary>
        /// Handlers are expected to set Text on the argument they receive. With no handler
        /// attached, Text keeps its empty default.
        /// </summary>
        public event EventHandler<UploadFileOrProjectEventArgs>? UploadRequested;
        public event EventHandler<UploadFileOrProjectEventArgs>? CurrentProjectRequested;

        /// <summary>
        /// Raises UploadRequested synchronously and reads back whatever the handler wrote into the
        /// same argument object. With no subscriber this returns an empty string rather than null.
        /// </summary>
        protected string GetTextOfUploadedDocument()
        {
            UploadFileOrProjectEventArgs e = new UploadFileOrProjectEventArgs();
            UploadRequested?.Invoke(this, e);
            return e.Text;
        }

        /// <summary>
        /// Linear in the token counts. For example, 1000 input tokens at 0.000003 plus 500 output
        /// tokens at 0.000015 gives 0.003 + 0.0075 = 0.0105.
        /// </summary>
        public double CostSoFar
        {
            get { return _inputTokensSoFar * costPerInputToken + _outputTokensSoFar * costPerOutputToken; }
        }

        /// <summary>
        /// Uses the same pattern as GetTextOfUploadedDocument, but raises CurrentProjectRequested
        /// to get the current project's text.
        /// </summary>
        protected string GetTextOfCurrentProject()
        {
            UploadFileOrProjectEventArgs e = new UploadFileOrProjectEventArgs();
            CurrentProjectRequested?.Invoke(this, e);
            return e.Text;
        }


        /// <summary>
        /// Batches fragments so that listeners get fewer, larger events. For example, a
        /// 25-character fragment stays buffered, and a following 20-character fragment makes 45
        /// &gt; 40, so both are raised as one 45-character event.
        /// </summary>
        internal void AppendCompletionText(string newText, bool isLast = false)
        {

            _bufferThis += newText;
            // The comparison is strictly greater, so exactly 40 characters stays buffered. isLast
            // flushes a short remainder, but an empty buffer raises nothing even when isLast is
            // true.
            if (_bufferThis.Length > _bufferLength || (isLast && _bufferThis.Length > 0))
            {
                // The buffer is copied and cleared before the event fires, so a handler that
                // appends more text starts a fresh batch instead of seeing the old one again.
                string text = _bufferThis;
                _bufferThis = string.Empty;

                NewCompletionText?.Invoke(this, new CompletionTextEventArgs(text));
            }
        }

        #region the model and discussion so far

        /// <summary>
        /// State kept for subclasses. The token counts start at zero and feed CostSoFar.
        /// </summary>
        protected string _lastDocumentUploadedText = string.Empty;
        protected double _inputTokensSoFar = 0;
        protected double _outputTokensSoFar = 0;

        /// <summary>
        /// Prices per single token, supplied by each subclass and multiplied by the counters in
        /// CostSoFar.
        /// </summary>
        protected abstract double costPerInputToken { get; }

        protected abstract double costPerOutputToken { get; }

        private void Constructor(AmyType type)
        {
            AmyType = type;

        }

        /// <summary>
        /// Because the constructor is internal, only types in this assembly can derive from the
        /// class. It stores the key and fixes the role that the prompt and greeting lookups depend
        /// on.
        /// </summary>
        internal AmyWrapperBase(string apiKey, Amy.AmyType type)
        {
            this.apiKey = apiKey;
            Constructor(type);
        }

        #endregion

        #region prompts, role and first greeting

        /// <summary>
        /// Maps the role to its system prompt. As with InitialAmyGreeting, the exception is reached
        /// only for an undefined AmyType value.
        /// </summary>
        protected string amySystemPrompt()
        {
            switch (this.AmyType)
            {
                case AmyType.FromTranscript:
                    return amyFromTranscriptSystemPrompt;
                case AmyType.FromDocument:
                    return amyFromDocumentSystemPrompt;
                case AmyType.EditModel:
                    return amyBuilderSystemPrompt;
                case AmyType.AnalyseModel:
                    return amyAnalyseModelSystemPrompt;
                case AmyType.ReviewModel:
                    return amyReviewSystemPrompt;
                default: throw new InvalidOperationException("Unexpected AmyType " + AmyType.ToString());
            }
        }

        #endregion

        /// <summary>
        /// These also return their own names as strings, for the same keying purpose as
        /// groupFormulas.
        /// </summary>
        public string FollowUpPrompt => nameof(FollowUpPrompt);
        public string ChunkQuestions => nameof(ChunkQuestions);
        /// <summary>
        /// Declared void, so any reply it produces can reach callers only through events or state
        /// such as NewCompletionText or LastResponseCode.
        /// </summary>
        public abstract void GetResponseAsync(string input);
        public abstract Task<string> GetResponse(string input, bool IsDocument);

        public abstract void AppendUserInput(string userInput, bool IsDocument);
        public abstract void AppendResponse(string response);

        public abstract List<string> AllResponses();

        public abstract void UpdateCosts();
        public abstract string ListOfFormulas();
        public abstract string PreviousResponse();
        public abstract void RollbackToResponse(int responsesSoFar);
        public abstract string FewShotExamples(string examplesForWhat);
        public abstract string WriteFormulasBasedOnExamples(string item, List<string> itemsThatAlreadyHaveFormulas);

        public abstract void RemoveMessagesBetween(int removeFrom, int removeTo);

        public abstract string WriteOneFormulaOrAssumptionFor(string examples, string reportLineName);

        public abstract string LastResponseCode { get; protected set; }

        public abstract string FewShotComponents(string userRequirementText, double minSimilarity, int noOfNeighbours);
        public abstract int MessageCount { get; }

        public abstract string CalmetoGetBasicTimeSettings { get; }

        public abstract string GetSensibleValuesFor { get; }
        public abstract string DealWithUnusedBefore { get; }
        public abstract string DealWithUnusedAfter { get; }

        public abstract string GetRelevantSummary(string item);
        public abstract bool RemoveLastUpload();
        public abstract string ConversationSoFar();

        /// <summary>
        /// The signature used by NewCompletionText. It receives the batched text in
        /// CompletionTextEventArgs.
        /// </summary>
        public delegate void NewCompletionTextEventHandler(object sender, Amy.CompletionTextEventArgs e);

    }


    #region Event arguments 

    // the event for new text output
    public class CompletionTextEventArgs : EventArgs
    {
        /// <summary>
        /// Set only in the constructor, so each event carries a fixed text.
        /// </summary>
        private readonly string _text;

        public CompletionTextEventArgs(string text)
        {
            _text = text;
        }

        public string Text => _text;
    }

    // the event for a file to be uploaded or the current project to be uploaded
    public class UploadFileOrProjectEventArgs : EventArgs
    {
        /// <summary>
        /// Starts as an empty string so that readers get "" rather than null when no handler writes
        /// to it. The setter lets an event handler return text to the code that raised the event.
        /// </summary>
        private string _text = "";
        public string Text { get { return _text; } set { _text = value; } }
    }

    #endregion


}
