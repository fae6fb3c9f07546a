/*
 * A fixed-size modal dialog where a student enters a session name and chooses whether to use the
 * instructor's settings, which is checked by default. Both are read-only properties read straight
 * from their controls after OK or Cancel (Enter or Esc) closes the dialog with that DialogResult.
 */
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace TradingSimulator
{
  /// <summary>
  /// The student's choice of the trading game to join (TradingSimulatorAPI.GetGameSettingsStudent):
  /// the session's name as the instructor gave it, and whether to take the instructor's settings.
  /// </summary>
  [Guid(modGUIDs.frmGetGameSettingsStudent_GUID)]
  public class frmGetGameSettingsStudent : Form
  {
    private TextBox txtSessionName;
    private CheckBox chkUseInstructorSettings;

    public frmGetGameSettingsStudent()
    {
      InitializeComponent();
    }

    public string SessionName
    {
      get { return txtSessionName.Text; }
    }

    public bool UseInstructorSettings
    {
      get { return chkUseInstructorSettings.Checked; }
    }

    private void InitializeComponent()
    {
      Label lblSessionName = new Label { Text = "Session name:", Location = new Point(12, 15), AutoSize = true };
      txtSessionName = new TextBox { Name = "txtSessionName", Location = new Point(120, 12), Width = 220 };
      chkUseInstructorSettings = new CheckBox { Name = "chkUseInstructorSettings", Text = "Use the instructor's settings", Checked = true, Location = new Point(120, 42), AutoSize = true };
      Button cmdOK = new Button { Name = "cmdOK", Text = "OK", DialogResult = DialogResult.OK, Location = new Point(184, 75) };
      Button cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(265, 75) };

      Text = "Join a Trading Game";
      FormBorderStyle = FormBorderStyle.FixedDialog;
      MaximizeBox = false;
      MinimizeBox = false;
      ShowInTaskbar = false;
      StartPosition = FormStartPosition.CenterParent;
      ClientSize = new Size(352, 110);
      AcceptButton = cmdOK;
      CancelButton = cmdCancel;
      Controls.AddRange(new Control[] { lblSessionName, txtSessionName, chkUseInstructorSettings, cmdOK, cmdCancel });
    }
  }
}
