/*
 * A fixed-size modal dialog for a new game's session name, start date, start time and six yes/no
 * choices of what the students are shown. Every property reads or writes its control directly. A
 * caller can fill in the name, date and time and choose whether the time picker is enabled, show
 * the dialog, and then read the same properties back. OK and Cancel, also reached with Enter and
 * Esc, close it through their DialogResult values, with no click handlers.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace TradingSimulator
{
  /// <summary>
  /// The instructor's settings for a new trading game (TradingSimulatorAPI.GetGameSettingsInstructor):
  /// the session's name, its start date (and time, for an intraday session) and what the students
  /// are shown of the instructor's profile.
  /// </summary>
  [Guid(modGUIDs.frmGetGameSettingsInstructor_GUID)]
  public class frmGetGameSettingsInstructor : Form
  {
    private TextBox txtSessionName;
    private DateTimePicker dtpStartDate;
    private DateTimePicker dtpStartTime;
    private CheckBox chkStrategies;
    private CheckBox chkTransform;
    private CheckBox chkIndexes;
    private CheckBox chkSymbols;
    private CheckBox chkGroups;
    private CheckBox chkAccount;

    public frmGetGameSettingsInstructor()
    {
      InitializeComponent();
    }

    public string SessionName
    {
      get { return txtSessionName.Text; }
      set { txtSessionName.Text = value; }
    }

    public DateTime SessionStartDate
    {
      get { return dtpStartDate.Value; }
      set { dtpStartDate.Value = value; }
    }

    /// <summary>
    /// The two pickers hold separate DateTime values, so this one's date part need not match
    /// SessionStartDate.
    /// </summary>
    public DateTime SessionStartTime
    {
      get { return dtpStartTime.Value; }
      set { dtpStartTime.Value = value; }
    }

    /// <summary>Only an intraday session starts at a time of day; otherwise the time stays as given.</summary>
    public bool SessionStartTimeEnabled
    {
      get { return dtpStartTime.Enabled; }
      set { dtpStartTime.Enabled = value; }
    }

    public bool ShowStrategies { get { return chkStrategies.Checked; } }
    public bool ShowTransform { get { return chkTransform.Checked; } }
    public bool ShowIndexes { get { return chkIndexes.Checked; } }
    public bool ShowSymbols { get { return chkSymbols.Checked; } }
    public bool ShowGroups { get { return chkGroups.Checked; } }
    public bool ShowAccount { get { return chkAccount.Checked; } }

    private void InitializeComponent()
    {
      Label lblSessionName = new Label { Text = "Session name:", Location = new Point(12, 15), AutoSize = true };
      txtSessionName = new TextBox { Name = "txtSessionName", Location = new Point(120, 12), Width = 220 };
      Label lblStart = new Label { Text = "Start date:", Location = new Point(12, 45), AutoSize = true };
      dtpStartDate = new DateTimePicker { Name = "dtpStartDate", Format = DateTimePickerFormat.Short, Location = new Point(120, 42), Width = 110 };
      dtpStartTime = new DateTimePicker { Name = "dtpStartTime", Format = DateTimePickerFormat.Time, ShowUpDown = true, Location = new Point(240, 42), Width = 100 };

      GroupBox grpShow = new GroupBox { Text = "Show the students", Location = new Point(12, 75), Size = new Size(328, 105) };
      chkStrategies = new CheckBox { Name = "chkStrategies", Text = "Strategies", Checked = true, Location = new Point(12, 20), AutoSize = true };
      chkTransform = new CheckBox { Name = "chkTransform", Text = "Transformation", Checked = true, Location = new Point(170, 20), AutoSize = true };
      chkIndexes = new CheckBox { Name = "chkIndexes", Text = "Indexes", Checked = true, Location = new Point(12, 47), AutoSize = true };
      chkSymbols = new CheckBox { Name = "chkSymbols", Text = "Symbols", Checked = true, Location = new Point(170, 47), AutoSize = true };
      chkGroups = new CheckBox { Name = "chkGroups", Text = "Groups", Checked = true, Location = new Point(12, 74), AutoSize = true };
      chkAccount = new CheckBox { Name = "chkAccount", Text = "Account", Checked = true, Location = new Point(170, 74), AutoSize = true };
      grpShow.Controls.AddRange(new Control[] { chkStrategies, chkTransform, chkIndexes, chkSymbols, chkGroups, chkAccount });

      Button cmdOK = new Button { Name = "cmdOK", Text = "OK", DialogResult = DialogResult.OK, Location = new Point(184, 192) };
      Button cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(265, 192) };

      Text = "Trading Game Settings";
      FormBorderStyle = FormBorderStyle.FixedDialog;
      MaximizeBox = false;
      MinimizeBox = false;
      ShowInTaskbar = false;
      StartPosition = FormStartPosition.CenterParent;
      ClientSize = new Size(352, 227);
      AcceptButton = cmdOK;
      CancelButton = cmdCancel;
      Controls.AddRange(new Control[] { lblSessionName, txtSessionName, lblStart, dtpStartDate, dtpStartTime, grpShow, cmdOK, cmdCancel });
    }
  }
}
