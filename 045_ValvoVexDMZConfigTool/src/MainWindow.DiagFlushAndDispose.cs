/*
 * Copies the diagnostic-flush settings from the form controls into the shared config, unless a
 * load is under way, and then rechecks whether the config has been altered. It also disposes the
 * form's components.
 */
using System;
using System.Windows.Forms;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ConfigTool
{
    /// <summary>
    /// Configuration tool for DMZ
    /// </summary>
    public partial class MainWindow : Form
    {
        private void chkDiagFlushOnWrite_CheckedChanged(object sender, EventArgs e)
        {
            // Skipped while the form is filled from config, so loading values does not count as an
            // edit.
            if (m_DuringLoad)
                return;

            m_Config.DiagFlushOnWrite = chkDiagFlushOnWrite.Checked;
            CheckConfigAltered();
            EnableDebugControls();
        }

        private void nudDiagFlushIntervalSeconds_ValueChanged(object sender, EventArgs e)
        {
            if (m_DuringLoad)
                return;

            // Convert.ToInt32 rounds a decimal to the nearest integer, with ties going to even
            // (2.5 gives 2).
            m_Config.DiagFlushIntervalSeconds = Convert.ToInt32(nudDiagFlushIntervalSeconds.Value);
            CheckConfigAltered();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
