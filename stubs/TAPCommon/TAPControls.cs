// Stand-in for TAPControls in Galtarix.TAPCommon, which is not here: TAPLinks, a grid of
// destination rows, each with a text box for its source (constant text, "{@Index field}" or a
// host value such as "{Repository Document ID}"); a right click inserts an index field or a custom
// menu item.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Galtarix.TAPCommon.TAPLib;

namespace Galtarix.TAPCommon.TAPControls
{
    public class Destination
    {
        public string ID { get; set; }
        public string DisplayName { get; set; }
        public bool Required { get; set; }
    }

    public class TAPLinksRow
    {
        public TAPLinksRow(Destination oDestination, TextBox oSource)
        {
            Destination = oDestination;
            Source = oSource;
        }

        public Destination Destination { get; private set; }
        public TextBox Source { get; private set; }
        public string SourceText { get { return Source.Text; } set { Source.Text = value; } }
    }

    public class LinkedAttributeDeletedException : Exception
    {
        public LinkedAttributeDeletedException(string strDetails) : base(strDetails) { Details = strDetails; }
        public string Details { get; private set; }
    }

    public class RequiredAttributeMissingException : Exception
    {
        public RequiredAttributeMissingException(string strDetails, string strOffendingItemID) : base(strDetails)
        {
            Details = strDetails;
            OffendingItemID = strOffendingItemID;
        }

        public string Details { get; private set; }
        public string OffendingItemID { get; private set; }
    }

    public class TAPLinks : UserControl
    {
        private const int RowHeight = 26;
        private readonly List<TAPLinksRow> m_oRows = new List<TAPLinksRow>();
        private readonly Label m_oDestinationHeading = new Label { Location = new Point(3, 3), AutoSize = true };
        private readonly Label m_oSourceHeading = new Label { AutoSize = true };
        private readonly Panel m_oPanel = new Panel { AutoScroll = true, Location = new Point(0, RowHeight) };
        private readonly ContextMenuStrip m_oMenu = new ContextMenuStrip();

        public TAPLinks()
        {
            Controls.Add(m_oDestinationHeading);
            Controls.Add(m_oSourceHeading);
            Controls.Add(m_oPanel);
            RequiredAttributePrefix = "";
            m_oMenu.ItemClicked += (s, e) => ((TextBox)m_oMenu.SourceControl).SelectedText = e.ClickedItem.Text;
        }

        public event Action<TAPLinksRow> RowTextChanged;

        public string CustomMenuCaption { get; set; }
        public string[] CustomMenuItems { get; set; }
        public string DestinationHeadingText { get { return m_oDestinationHeading.Text; } set { m_oDestinationHeading.Text = value; } }
        public string SourceHeadingText { get { return m_oSourceHeading.Text; } set { m_oSourceHeading.Text = value; } }
        public int MaxEditTextLength { get; set; }
        public string RequiredAttributePrefix { get; set; }

        public IEnumerable<TAPLinksRow> Rows { get { return m_oRows; } }

        public bool HasLinkedRows { get { return m_oRows.Any(r => r.SourceText != ""); } }

        /// <summary>Fills the right-click menu with the index fields of the setup and the custom items.</summary>
        public void Init(IReleaseSetupDataNet oSetupData)
        {
            m_oMenu.Items.Clear();
            foreach (var oField in oSetupData.IndexFields)
                m_oMenu.Items.Add("{@" + oField.Name + "}");
            foreach (string strItem in CustomMenuItems ?? new string[0])
                m_oMenu.Items.Add(strItem);
        }

        public void AddRow(Destination oDestination, string strSourceText)
        {
            int nTop = m_oRows.Count * RowHeight;
            int nHalf = m_oPanel.ClientSize.Width / 2;
            m_oPanel.Controls.Add(new Label
            {
                Text = (oDestination.Required ? RequiredAttributePrefix : "") + oDestination.DisplayName,
                Location = new Point(3, nTop + 3),
                Size = new Size(nHalf - 6, RowHeight - 6)
            });
            var oSource = new TextBox
            {
                Text = strSourceText,
                MaxLength = MaxEditTextLength > 0 ? MaxEditTextLength : 32767,
                Location = new Point(nHalf, nTop),
                Size = new Size(nHalf - 20, RowHeight - 6),
                ContextMenuStrip = m_oMenu,
                // Mono gives each TextBox its own edit menu, which would be shown before the strip.
                ContextMenu = null
            };
            var oRow = new TAPLinksRow(oDestination, oSource);
            oSource.TextChanged += (s, e) => { if (RowTextChanged != null) RowTextChanged(oRow); };
            m_oPanel.Controls.Add(oSource);
            m_oRows.Add(oRow);
        }

        public void RemoveAllRows()
        {
            m_oPanel.Controls.Clear();
            m_oRows.Clear();
        }

        public TAPLinksRow GetRowByID(string strID)
        {
            return m_oRows.FirstOrDefault(r => r.Destination.ID == strID);
        }

        /// <summary>Throws for the first required row that has no source.</summary>
        public void Verify()
        {
            var oMissing = m_oRows.FirstOrDefault(r => r.Destination.Required && r.SourceText == "");
            if (oMissing != null)
                throw new RequiredAttributeMissingException(oMissing.Destination.DisplayName + " has no source", oMissing.Destination.ID);
        }

        public void SetLinkFocus(string strID)
        {
            var oRow = GetRowByID(strID);
            if (oRow != null) oRow.Source.Focus();
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            m_oSourceHeading.Left = ClientSize.Width / 2;
            m_oPanel.Size = new Size(ClientSize.Width, Math.Max(0, ClientSize.Height - RowHeight));
        }
    }
}
