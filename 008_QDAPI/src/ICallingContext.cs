using System;
using System.Linq;

namespace QDAPI
{
    /// <summary>
    /// Numbers group views by screen in steps of ten, with views of one screen sharing the tens
    /// digit (30 and 31 are both BoQ, 60 and 61 both Planner); NothingSelected is 0, which a new
    /// context holds until a screen is written.
    /// </summary>
    public enum CallingTabPage
    {
        NothingSelected,
        /// <summary>
        /// Condensed and expanded WBS views share ContextWBS, which links rows between them through
        /// the Matching fields.
        /// </summary>
        CondensedWBS = 10,
        ExpandedWBS = 20,
        BoQBoQView = 30,
        BoQMinutesView = 31,
        // Actual 1 view of Minutes
        Minutes = 40,
        // Actual 1 view of Nomenclatures
        Nomenclatures = 50,
        // Actual 2 view in Planner
        PlannerMinutesView = 60,
        PlannerGanttView = 61,
        // Actual 1 view of Overhead
        Overhead = 70,
        ReportGenerator = 80,
    }

    public enum IExportType
    {
        WithFormulas,
        WithoutFormulas,
        RawData
    }
    

    public enum ViewReportGenerator
    {
        ReportGeneratorMainView,
        ReportGeneratorHeaderFirstPage,
        ReportGeneratorHeaderNextPage,
        ReportGeneratorHeaderOptionPage,
        ReportGeneratorBottomPages
    }



    public class ContextWBS
    {
        public string HexID;
        // WBS Identifier of the row beginning a column block in a row block
        public string ColID;
        // ColID of a given column block in a row block
        public string ColSubID;

        /// <summary>
        /// Row and column values stay 0 until the host fills them, so 0 cannot be told apart from
        /// an unset position.
        /// </summary>
        public int ActiveRow;
        public int ActiveColumn;
        public int SelectedFirstRow;
        public int SelectedLastRow;
        public int SelectedFirstColumn;
        public int SelectedLastColumn;
        public int MatchingRowInCondensed;
        public int MatchingRowInExtended;
        public int MatchingTotalRowInExtended;



    }

    public class ContextMinutes
    {
        public string HexID;
        // Item Number (both first or subsequent ones)
        public string RowNumber;
        // Active ColID
        public string ColID;
        // Active Column Position
        public int ColPosition;

    }

    public class ContextBOQ
    {
        // Minutes and BoQ contextual information
        public string SelectedSheetName;
        public int ActiveRow;
        public int ActiveColumn;
        public int SelectedSheetPosition;
        public int SelectedFirstRow;
        public int SelectedLastRow;
        public int SelectedFirstColumn;
        public int SelectedLastColumn;
    }

    public class ContextNomenclatures
    {
        public int SelectedFirstRow;
        public int SelectedLastRow;
        public int SelectedFirstColumn;
        public int SelectedLastColumn;
    }

    public class ContextOverhead
    {
        public string SelectedSheetName;
        public int SelectedSheetPosition;
        public int ActiveRow;
        public int ActiveColumn;
        public int SelectedFirstRow;
        public int SelectedLastRow;
        public int SelectedFirstColumn;
        public int SelectedLastColumn;
    }

    public class ContextReportGenerator
    {
        /// <summary>
        /// Defaults to ReportGeneratorMainView, the first member, on a new context.
        /// </summary>
        public ViewReportGenerator WhichView;
        public int ActiveRow;
        public int ActiveColumn;
        public int SelectedFirstRow;
        public int SelectedLastRow;
        public int SelectedFirstColumn;
        public int SelectedLastColumn;
    }


    public class ContextPlanner
    {
        /// <summary>
        /// Null until the host sets it; no item selected reads as null.
        /// </summary>
        public string SelectedGUID;
    }




    /// <summary>
    /// Passed to extension code when an event fires; setting MustCancel asks the host to cancel
    /// that event.
    /// </summary>
    public class ICallingContext
    {
        // Identification of the event in LorsaTro
        public string CallingEventName;
        // Does Lorsatro need to cancel the event
        public bool MustCancel;
        // User Object for any purpose, even one
        public object UserDefinedObject;
        // Is this event coming from a foreign macro
        public bool IsForeignMacro;
        // Which tab contextually is selected (depend from active spreadsheet, must be written from API)
        public CallingTabPage CallingTabPage ;
        // Calling workbook contextual information
        public ContextWBS CallingContextWBS;
        public ContextMinutes CallingContextMinutes;
        public ContextBOQ CallingContextBOQ;
        public ContextNomenclatures CallingContextNomenclatures;
        public ContextPlanner CallingContextPlanner;
        public ContextOverhead CallingContextOverhead;
        public ContextReportGenerator CallingContextReportGenerator;
        /// <summary>
        /// Defaults to false on construction.
        /// </summary>
        public bool EditModeActive;
        // Is the event a macro event
        public bool IsFromEventMacro;
        // Is the event a User Event -> ID of the user triggering the event
        public string CallingUserID;


        // Constructor (full phase)
        public ICallingContext()
        {
            // Nothing Selected (Otherwise activate contextual tasks programming)
            CallingTabPage = CallingTabPage.NothingSelected;
            // Every sub-context is created here, so extension code can read any of them without a
            // null check even when its screen is not the active one; only the block matching
            // CallingTabPage carries meaningful values, the rest keep defaults.
            CallingContextWBS = new ContextWBS();
            CallingContextMinutes = new ContextMinutes();
            CallingContextBOQ = new ContextBOQ();
            CallingContextNomenclatures = new ContextNomenclatures();
            CallingContextPlanner = new ContextPlanner();
            CallingContextOverhead = new ContextOverhead();
            CallingContextReportGenerator = new ContextReportGenerator();


        }

    }


}
