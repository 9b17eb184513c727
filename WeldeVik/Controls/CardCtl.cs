/*
 * Hosts an editable card or label layout in a Windows Forms control. The layout is a list of
 * drawable objects (text, multi-field text, barcodes, images, lines, boxes, ovals) painted over a
 * rounded card outline, and the card's size, margins and page come from a table of templates keyed
 * by card type. Mouse and keyboard handlers turn pixel positions into card units with the same
 * scale, unit and offset the painter uses, then select, move, resize, nudge and reorder objects
 * and mark the layout dirty. The same painting code draws to a printer Graphics at page scale 1
 * and takes off the printer's hardware offsets. Layouts are saved and loaded as a fixed sequence
 * of serialized values headed by a version number, and a second instance of the control can serve
 * as the card's back side.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Drawing.Text;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Runtime.Serialization.Formatters.Soap;
using System.Windows.Forms;
using System.Diagnostics;
using System.Text;

using WeldeVik.Drawing.IsiDraw;

namespace WeldeVik.Controls
{



    /// <summary>
    /// A control to lay out ID cards and labels on.
    /// 
    /// Create a barcode on a label, or paste images, lines or boxes.
    /// 
    /// Then save the layout as a file with the SerializeCards() method,
    /// and print it with PrintCard() or PrintCardMulti().
    /// 
    /// </summary>
    /// 

    [Serializable]
    public class CardCtl : System.Windows.Forms.Control, IParagonHost
    {
        /// <summary>
        /// Raised after an object may have changed through its property form, the crop dialog or a
        /// text edit from the context menu; the event argument carries that object so the host can
        /// refresh whatever depends on it.
        /// </summary>
        public event IDCardEventHandler IsiObjChanged;

        /// <summary>
        /// Raises IsiObjChanged only when a handler is attached; with no subscribers the call does
        /// nothing and cannot throw on the null delegate.
        /// </summary>
        protected virtual void OnIsiObjChanged(IDCardEventArgs e)
        {
            if (IsiObjChanged != null)
            {
                IsiObjChanged.Invoke(this, e);
            }
        }

        /// <summary>
        /// Raised when card-level properties are asked for, either by a double click on empty card
        /// space or by the card's own context menu; the control shows no form of its own for them,
        /// so the host must handle this to offer any.
        /// </summary>
        public event EventHandler TemplateProperties;

        /// <summary>
        /// Same null check as OnIsiObjChanged, so raising with no subscribers is a no-op.
        /// </summary>
        protected virtual void OnTemplateProperties(EventArgs e)
        {
            if (TemplateProperties != null)
            {
                TemplateProperties(this, e);
            }
        }

        /// <summary>
        /// Fills CardTemplates with one template per supported card type, keyed by the enum
        /// member's name as ToString returns it, which is exactly how the CardType setter looks
        /// them up. All sizes and margins are in inches. Hashtable.Add throws on a key that is
        /// already present, so this can run only once per table; the constructor makes that one
        /// call.
        /// </summary>
        public void InitCardTemplates()
        {
            {
                // The single-card entries give the page the card's own size turned on its side and
                // zero margins, so the card covers the whole page with nothing left around it.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.313F, 2.063F);
                cd.m_pageSize = new RectangleF(0, 0, 2.063F, 3.313F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR79_PVC);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                CardTemplates.Add(CardType.CR79_PVC.ToString(), cd );
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.370F, 2.125F);
                cd.m_pageSize = new RectangleF(0, 0, 2.125F, 3.370F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR80_PVC);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                CardTemplates.Add(CardType.CR80_PVC.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.625F, 2.375F);
                cd.m_pageSize = new RectangleF(0, 0, 2.375F, 3.625F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR90_PVC);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                CardTemplates.Add(CardType.CR90_PVC.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.875F, 2.625F);
                cd.m_pageSize = new RectangleF(0, 0, 2.625F, 3.875F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR100_PVC);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                CardTemplates.Add(CardType.CR100_PVC.ToString(), cd);
            }

            {
                // The next five entries centre one card on a 4 by 6 page. Left and right margins
                // come from the page's 6-inch height less the card's width, top and bottom from
                // the page's 4-inch width less the card's height, each halved: for a 3.370 by
                // 2.125 card that gives (6 - 3.370) / 2 = 1.315 and (4 - 2.125) / 2 = 0.9375.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.370F, 2.125F);
                cd.m_pageSize = new RectangleF(0, 0, 4.000F, 6.000F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR80_TESLIN);
                cd.m_marginLeft = (cd.m_pageSize.Height - cd.m_cardSize.Width) / 2;
                cd.m_marginTop = (cd.m_pageSize.Width - cd.m_cardSize.Height) / 2;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                CardTemplates.Add(CardType.CR80_TESLIN.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.250F, 2.3125F);
                cd.m_pageSize = new RectangleF(0, 0, 4.000F, 6.000F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.IBM_TESLIN);
                // For a 3.250 by 2.3125 card the same formulas give (6 - 3.250) / 2 = 1.375 left
                // and right and (4 - 2.3125) / 2 = 0.84375 top and bottom.
                cd.m_marginLeft = (cd.m_pageSize.Height - cd.m_cardSize.Width) / 2;
                cd.m_marginTop = (cd.m_pageSize.Width - cd.m_cardSize.Height) / 2;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                CardTemplates.Add(CardType.IBM_TESLIN.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 5.50F, 3.50F);
                cd.m_pageSize = new RectangleF(0, 0, 4.000F, 6.000F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.JUMBO_TESLIN);
                // At 5.50 by 3.50 the formulas leave exactly 0.25 inch on every side: (6 - 5.5) /
                // 2 and (4 - 3.5) / 2.
                cd.m_marginLeft = (cd.m_pageSize.Height - cd.m_cardSize.Width) / 2;
                cd.m_marginTop = (cd.m_pageSize.Width - cd.m_cardSize.Height) / 2;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                CardTemplates.Add(CardType.JUMBO_TESLIN.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 4.25F, 2.50F);
                cd.m_pageSize = new RectangleF(0, 0, 4.000F, 6.000F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.LUGGAGE_TESLIN);
                // A 4.25 by 2.50 card leaves 0.875 left and right and 0.75 top and bottom.
                cd.m_marginLeft = (cd.m_pageSize.Height - cd.m_cardSize.Width) / 2;
                cd.m_marginTop = (cd.m_pageSize.Width - cd.m_cardSize.Height) / 2;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                CardTemplates.Add(CardType.LUGGAGE_TESLIN.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.875F, 2.625F);
                cd.m_pageSize = new RectangleF(0, 0, 4.000F, 6.000F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.MILITARY_TESLIN);
                cd.m_marginLeft = (cd.m_pageSize.Height - cd.m_cardSize.Width) / 2;
                cd.m_marginTop = (cd.m_pageSize.Width - cd.m_cardSize.Height) / 2;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                CardTemplates.Add(CardType.MILITARY_TESLIN.ToString(), cd);
            }



            //Thermal Roll Labels

            {
                // Roll labels set m_singleSided and give the page the label's size turned on its
                // side; only the 2 by 3, 3 by 4 and 4 by 3 rolls set m_flipOrientation to true,
                // while this 1.25 by 2.25 roll sets it false explicitly.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 1.25F, 2.25F);
                cd.m_pageSize = new RectangleF(0, 0, 2.25F, 1.25F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.ROLLLABEL125BY225);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                cd.m_flipOrientation = false;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.ROLLLABEL125BY225.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.0F, 2.0F);
                cd.m_pageSize = new RectangleF(0, 0, 2, 3);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.ROLLLABEL2BY3);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                cd.m_flipOrientation = true;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.ROLLLABEL2BY3.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.0F, 4F);
                cd.m_pageSize = new RectangleF(0, 0, 4, 3);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.ROLLLABEL3BY4);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                cd.m_flipOrientation = true;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.ROLLLABEL3BY4.ToString(), cd);
            }

            {
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 4F, 3F);
                cd.m_pageSize = new RectangleF(0, 0, 3, 4);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.ROLLLABEL4BY3);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                cd.m_flipOrientation = true;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.ROLLLABEL4BY3.ToString(), cd);
            }

            {
                // A 5 by 0.5 inch band, single sided, with m_flipOrientation left at whatever the
                // template type starts with.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 5F, 0.5F);
                cd.m_pageSize = new RectangleF(0, 0, 0.5F, 5);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.WRISTBAND);
                cd.m_marginLeft = 0;
                cd.m_marginTop = 0;
                cd.m_marginRight = 0;
                cd.m_marginBottom = 0;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.WRISTBAND.ToString(), cd);
            }
            

            //Mug books

            {
                // A sheet of 6 by 6 small cells with separate column and row spacing. The column
                // direction adds up to 6 x 1.4173 + 5 x 0.240 + 2 x 0.655, about 11.01 inches, and
                // the row direction to 6 x 1 + 5 x 0.250 + 2 x 0.623, about 8.50 inches.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0,0,1.4173F,1F);
                cd.m_pageSize = new RectangleF(0,0,8.50F,11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.MUGBOOK);
                cd.m_marginLeft = 0.655f;
                cd.m_marginTop = 0.623f;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 6;
                cd.m_rowCount = 6;
                cd.m_columnSpacing = 0.240f;
                cd.m_rowSpacing = 0.250f;
                CardTemplates.Add(CardType.MUGBOOK.ToString(), cd );
            }



            //Multi-up card sheets



            {
                // Two columns by four rows of cards: 2 x 3.375 + 0.430 + 2 x 0.650 = 8.48 inches
                // across the columns and 4 x 2.125 + 3 x 0.420 + 2 x 0.660 = 11.08 down the rows.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0,0,3.375F,2.125F);
                cd.m_pageSize = new RectangleF(0,0,8.50F,11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR80_8UP);
                cd.m_marginLeft = 0.650f;
                cd.m_marginTop = 0.660F;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 2;
                cd.m_rowCount = 4;
                cd.m_columnSpacing = 0.430f;
                cd.m_rowSpacing = 0.420f;
                CardTemplates.Add(CardType.CR80_8UP.ToString(), cd );
            }

            {
                // Same geometry as the entry before it under a second card type, so the two types
                // differ only in their key and description.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0,0,3.375F,2.125F);
                cd.m_pageSize = new RectangleF(0,0,8.50F,11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR80_8UP2);
                cd.m_marginLeft = 0.650f;
                cd.m_marginTop = 0.660F;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 2;
                cd.m_rowCount = 4;
                cd.m_columnSpacing = 0.430f;
                cd.m_rowSpacing = 0.420f;
                CardTemplates.Add(CardType.CR80_8UP2.ToString(), cd );
            }

            {
                // Two by three cards: 2 x 3.375 + 0.625 + 2 x 0.562 = 8.499 across and 3 x 2.125 +
                // 2 x 1.025 + 2 x 1.287 = 10.999 down, which matches the 8.5 by 11 page.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0,0,3.375F,2.125F);
                cd.m_pageSize = new RectangleF(0,0,8.50F,11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.CR80_6UP);
                cd.m_marginLeft = 0.562f;
                cd.m_marginTop = 1.287F;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 2;
                cd.m_rowCount = 3;
                cd.m_columnSpacing = 0.625f;
                cd.m_rowSpacing = 1.025f;
                CardTemplates.Add(CardType.CR80_6UP.ToString(), cd );
            }



            {
                // Single-sided label sheets follow; those with zero column spacing have
                // neighbouring labels touching side by side. This one holds 2 columns by 3 rows of
                // 4 by 3.333 inch labels.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0,0,4,3.333333333333333333F);
                cd.m_pageSize = new RectangleF(0,0,8.50F,11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.AVERY8254);
                cd.m_marginLeft = 0.15625f;
                cd.m_marginTop = 0.5f;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 2;
                cd.m_rowCount = 3;
                cd.m_columnSpacing = 0;
                cd.m_rowSpacing = 0.1875f;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.AVERY8254.ToString(), cd );
            }

            {
                // Two columns by five rows of 3.995 by 2 inch labels; unlike the other sheets its
                // right margin (0.165) differs from its left (0.18).
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 3.995F, 2.00F);
                cd.m_pageSize = new RectangleF(0, 0, 8.50F, 11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.AVERY8253);
                cd.m_marginLeft = 0.18f;
                cd.m_marginTop = 0.5f;
                cd.m_marginRight = 0.165f;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 2;
                cd.m_rowCount = 5;
                cd.m_columnSpacing = 0F;
                cd.m_rowSpacing = 0.165f;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.AVERY8253.ToString(), cd );
            }

            {
                // Three columns by ten rows of 2.625 by 1 inch labels, the densest sheet in the
                // table.
                CardTemplate cd = new CardTemplate();
                cd.m_cardSize = new RectangleF(0, 0, 2.625F, 1);
                cd.m_pageSize = new RectangleF(0, 0, 8.50F, 11.00F);
                cd.m_description = CardTypeUtilities.GetCardNameFromType(CardType.AVERY8250);
                cd.m_marginLeft = 0.1875f;
                cd.m_marginTop = 0.5f;
                cd.m_marginRight = cd.m_marginLeft;
                cd.m_marginBottom = cd.m_marginTop;
                cd.m_columnCount = 3;
                cd.m_rowCount = 10;
                cd.m_columnSpacing = 0;
                cd.m_rowSpacing = 0.125f;
                cd.m_singleSided = true;
                CardTemplates.Add(CardType.AVERY8250.ToString(), cd);
            }
        }



#region Windows Control Code
        /// <summary>
        /// Component container in the designer pattern; disposed with the control when it has been
        /// created.
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Sets the starting size and wires the control's own resize, focus, mouse, paint and key
        /// events to the handlers in this class; nothing works interactively until this has run.
        /// </summary>
        private void InitializeComponent()
        {
            this.Size = new System.Drawing.Size(496, 448);
            this.Resize += new System.EventHandler(this.CardCtl_Resize);
            this.Enter += new System.EventHandler(this.CardCtl_Enter);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.CardCtl_MouseUp);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.CardCtl_Paint);
            this.DoubleClick += new System.EventHandler(this.CardCtl_DoubleClick);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.CardCtl_MouseMove);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.CardCtl_MouseDown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.CardCtl_KeyDown);
            this.Leave += new System.EventHandler(this.CardCtl_Leave);
        }

        /// <summary>
        /// An explicit Dispose also frees the background image and the memory stream it was decoded
        /// from; the finalizer path leaves both for the runtime.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
                ReleaseImage();
            }
            base.Dispose(disposing);
        }
#endregion

        /// <summary>
        /// Card templates keyed by CardType name. Each control builds its own table in the
        /// constructor, so changing a template object here does not touch another control's copy.
        /// </summary>
        Hashtable CardTemplates;

        /// <summary>
        /// Order matters: the template table must exist and be filled before anything can set
        /// CardType, because that setter reads from it.
        /// </summary>
        public CardCtl()
        {
            InitializeComponent();
            CardTemplates = new Hashtable();
            // Starts with an empty object list; DeserializeCards or the Fields setter replaces it
            // later.
            m_isiObjectCollection = new IsiObjectCollection();
            InitCardTemplates();

            // Forms control styles...
            SetStyle(ControlStyles.UserPaint, true);

            // Double buffering with all painting done in WM_PAINT keeps the card, grid and objects
            // from flickering while they are drawn in layers.
            SetStyle(ControlStyles.DoubleBuffer, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            SetStyle(ControlStyles.StandardClick, true);
            SetStyle(ControlStyles.Selectable, true);
            // Must be enabled before BackColor is set to Transparent below, since Windows Forms
            // rejects a transparent back colour on a control without this style.
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);

            this.BackColor = System.Drawing.Color.Transparent;

            // A fresh control starts clean, so nothing done while building it counts as an unsaved
            // change.
            Dirty = false;
        }

        /// <summary>
        /// Objects on the card. Paint walks it from the last index to the first, so the object at
        /// index 0 is drawn last and ends up over the others.
        /// </summary>
        IsiObjectCollection m_isiObjectCollection;

        /// <summary>
        /// Object that shows handles and receives keyboard nudges; null when nothing is selected.
        /// Deleting, reordering, replacing the list and losing focus all reset it.
        /// </summary>
        IsiObject m_selectedObject;

        /// <summary>
        /// Location and size of the selected object at the last mouse press on it; resizing passes
        /// it to MoveHandle and Escape restores the object to it.
        /// </summary>
        RectangleF m_origin;
        /// <summary>
        /// Card-unit point of the last press. During a move its X is set to float.MinValue once the
        /// drag has passed the small jitter threshold, which keeps the threshold test passing
        /// afterwards.
        /// </summary>
        PointF m_down;
        /// <summary>
        /// Distance from the object's top-left corner to the press point, kept so the object
        /// follows the pointer during a drag without jumping to put its corner under it.
        /// </summary>
        PointF m_downOffset;
        /// <summary>
        /// Size while a handle is dragged; None otherwise, which also covers a plain move with the
        /// mouse held.
        /// </summary>
        SelectionMode m_selectionMode;
        /// <summary>
        /// Handle number from the selected object's HitTest; zero means the press hit no handle.
        /// </summary>
        int m_nDragHandle;

        /// <summary>
        /// Replacing the list drops the selection, because the old selected object need not be part
        /// of the new list.
        /// </summary>
        public IsiObjectCollection Fields
        {
            get { return m_isiObjectCollection; }
            set { m_isiObjectCollection = value; m_selectedObject = null; Invalidate(); }
        }

        bool m_bDirty;

        /// <summary>
        /// Set by edits and cleared only by a completed save or a load; changing it raises no
        /// event, so callers have to read it to learn about unsaved work.
        /// </summary>
        public bool Dirty
        {
            get { return m_bDirty; }
            set
            {
                if (m_bDirty != value)
                {
                    m_bDirty = value;
                }
            }
        }

        bool m_bMagEnabled;

        /// <summary>
        /// Turns on the black stripe preview and, for text and multi-field objects, the mag-track
        /// items in their context menu.
        /// </summary>
        public bool MagEnabled
        {
            get { return m_bMagEnabled; }
            set
            {
                if (m_bMagEnabled != value)
                {
                    m_bMagEnabled = value;
                }
            }
        }

        string m_MagType = "1";

        public string MagType
        {
            get { return m_MagType; }
            set { m_MagType = value; }
        }

        
        /// <summary>
        /// Grid lines show on screen only while the control is Enabled, and never on printed cards.
        /// </summary>
        bool m_bGrid = true;

        public bool Grid
        {
            get { return m_bGrid; }
            set
            {
                if ( m_bGrid != value )
                {
                    m_bGrid = value;
                    this.Invalidate();
                }
            }
        }

        bool m_bOverBleed = true;

        /// <summary>
        /// On a real print, not a preview, the card's background rectangle grows 0.05 inch past
        /// each edge before it is clipped, so colour runs past the cut line.
        /// </summary>
        public bool OverBleed
        {
            get { return m_bOverBleed; }
            set
            {
                if ( m_bOverBleed != value )
                {
                    m_bOverBleed = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Chooses inches or millimetres as the Graphics page unit; PaintCard multiplies every card
        /// dimension by 25.4 for millimetres, so the card appears at the same size in either unit.
        /// </summary>
        GridUnits m_gridUnits = GridUnits.Inch;

        public GridUnits GridUnits
        {
            get { return m_gridUnits; }
            set
            {
                if ( m_gridUnits != value )
                {
                    m_gridUnits = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Grid step in card units; it is also the base step for snapping, for arrow-key nudges and
        /// for the default size given to shapes left with zero width or height.
        /// </summary>
        float m_gridSize = 0.125F;

        public float GridSize
        {
            get { return m_gridSize; }
            set
            {
                if (m_gridSize <= 0)
                {
                    m_gridSize = 0.125F;
                }

                if ( m_gridSize != value )
                {
                    m_gridSize = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Holding Control during a drag inverts this setting for that drag only.
        /// </summary>
        bool m_bSnapToGrid = true;

        public bool SnapToGrid
        {
            get { return m_bSnapToGrid; }
            set
            {
                if ( m_bSnapToGrid != value )
                {
                    m_bSnapToGrid = value;
                    this.Invalidate();
                }
            }
        }

        bool m_bWaterMark = true;

        /// <summary>
        /// Draws the watermark text, the card type name and the printer name on screen; none of
        /// them is ever printed.
        /// </summary>
        public bool WaterMark
        {
            get { return m_bWaterMark; }
            set
            {
                if ( m_bWaterMark != value )
                {
                    m_bWaterMark = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        string m_waterMarkText = "";

        public string WaterMarkText
        {
            get { return m_waterMarkText; }
            set
            {
                if ( m_waterMarkText != value )
                {
                    m_waterMarkText = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        CardLayout m_cardLayout = CardLayout.Landscape;

        /// <summary>
        /// Changing orientation swaps the card's width and height everywhere it is drawn and
        /// re-derives the printer page's margins and landscape flag through SetPrinterMargins.
        /// </summary>
        public CardLayout CardLayout
        {
            get { return m_cardLayout; }
            set
            {
                if ( m_cardLayout != value )
                {
                    m_cardLayout = value;
                    SetPrinterMargins();
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        CardType m_cardType = CardType.CR80_PVC;

        public CardType CardType
        {
            get { return m_cardType; }
            set
            {
                if ( m_cardType != value )
                {
                    m_cardType = value;
                    // Looks the template up by the type's name and falls back to an empty template
                    // for a type missing from the table. The lookup runs only when the type
                    // changes, so right after construction the template in use is the field's own
                    // new CardTemplate rather than the table's CR80_PVC entry.
                    m_cardTemplate = (CardTemplate)CardTemplates[m_cardType.ToString()] ?? new CardTemplate();
                    SetPrinterMargins();
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Template in use: card size, margins, shifts and page settings. Loading a layout replaces
        /// it with the copy stored in the file.
        /// </summary>
        CardTemplate m_cardTemplate = new CardTemplate();

        /// <summary>
        /// Assigning a template directly leaves CardType and the printer margins as they were; only
        /// the drawing changes.
        /// </summary>
        public CardTemplate CardTemplate
        {
            get { return m_cardTemplate; }
            set
            {
                if (m_cardTemplate != value)
                {
                    m_cardTemplate = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        TextRenderingHint m_textRenderingHint;

        public TextRenderingHint TextRendering
        {
            get { return m_textRenderingHint; }
            set
            {
                if ( m_textRenderingHint != value )
                {
                    m_textRenderingHint = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        SmoothingMode m_smoothingMode = SmoothingMode.None;

        public SmoothingMode Smoothing
        {
            get { return m_smoothingMode; }
            set
            {
                if ( m_smoothingMode != value )
                {
                    m_smoothingMode = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Blank border around the card on screen, in card units; GetGraphicsScale leaves room for
        /// it on every side and the painter translates by it before drawing the card.
        /// </summary>
        float m_margin = 0.125F;

        public float Margin
        {
            get { return m_margin; }
            set
            {
                if ( m_margin != value )
                {
                    m_margin = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Offset of the drop shadow down and to the right, in card units; zero or less turns it
        /// off. The shadow is drawn on screen only.
        /// </summary>
        float m_shadow = 0.03F;

        public float Shadow
        {
            get { return m_shadow; }
            set
            {
                if ( m_shadow != value )
                {
                    m_shadow = value;
                    this.Invalidate();
                }
            }
        }

        Color m_shadowColor = Color.Black;

        public Color ShadowColor
        {
            get { return m_shadowColor; }
            set
            {
                if ( m_shadowColor != value )
                {
                    m_shadowColor = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Alpha multiplier for the background image: 1 draws it untouched, 0.5 halves every
        /// pixel's alpha through a colour matrix, 0 makes it invisible.
        /// </summary>
        float m_backgroundTransparency = 1.0F;

        public float BackGroundTransparency
        {
            get { return m_backgroundTransparency; }
            set
            {
                if ( m_backgroundTransparency != value )
                {
                    m_backgroundTransparency = value;
                    this.Dirty = true;
                    this.Invalidate();
                }
            }
        }

        bool m_ShowSlot = false;

        /// <summary>
        /// Shows the translucent slot bar near the top edge on screen; unlike most setters here it
        /// marks the layout dirty and repaints even when the value does not change.
        /// </summary>
        public bool ShowSlot
        {
            get { return m_ShowSlot;  }
            set 
            {
                m_ShowSlot = value;    
                this.Dirty = true;
                this.Invalidate();

            }
        }

        /// <summary>
        /// Decoded background image, kept out of serialization; only the file name is saved and the
        /// image is decoded again from it.
        /// </summary>
        [NonSerialized]
        Image m_cardBackground;

        /// <summary>
        /// Bytes of the background file. GDI+ needs the stream an image came from to stay open for
        /// as long as the image is used, so the stream is kept here and disposed together with the
        /// image.
        /// </summary>
        MemoryStream m_backgroundStream;




        /// <summary>
        /// Background path, relative to DataDirectory unless rooted, or empty for no background.
        /// </summary>
        string m_cardBackgroundFile = "";

        [Description("Specifies the background image for the card")]
        [Category("WeldeVik")]
        public string CardBackground
        {
            get { return m_cardBackgroundFile; }
            set
            {
                if (m_cardBackgroundFile != value)
                {
                    // Null and empty both clear the background and free the decoded image.
                    if ((value == null) || (value == ""))
                    {
                        m_cardBackgroundFile = "";
                        ReleaseImage();
                    }
                    else
                    {
                        m_cardBackgroundFile = value;
                        // A leading file: prefix is dropped in any letter case, leaving the path
                        // after it.
                        if (m_cardBackgroundFile.ToLower().StartsWith("file:"))
                        {
                            m_cardBackgroundFile = m_cardBackgroundFile.Substring(5);
                        }

                        // Path.Combine keeps a rooted name as it is and joins a relative one to
                        // DataDirectory; with DataDirectory still null it throws, so DataDirectory
                        // must be set before a background is assigned. A missing file keeps the
                        // name but frees the image, which Paint then flags on screen.
                        if (File.Exists(Path.Combine(DataDirectory, m_cardBackgroundFile)))
                        {
                            // A file that exists but can't be decoded makes GetImageFromFile throw
                            // an ApplicationException, which leaves this setter uncaught.
                            m_cardBackground = GetImageFromFile(Path.Combine(DataDirectory, m_cardBackgroundFile));
                        }
                        else
                        {
                            ReleaseImage();
                        }
                    }
                    Dirty = true;
                    Invalidate();
                }
            }
        }

        /// <summary>
        /// Works with _printerName: an empty name means the default printer is wanted, null means
        /// the name should be derived again from the template's page settings.
        /// </summary>
        bool m_useDefaultPrinter = false;
        string _printerName = null;

        public PageSettings CardPageSettings
        {
            get
            {
                // A printer that is no longer installed leaves PrinterSettings invalid; blanking
                // its name sends the settings back to the default printer before anyone prints
                // with them.
                if ((m_cardTemplate.PageSettings != null) 
                    && (m_cardTemplate.PageSettings.PrinterSettings != null)
                    && (m_cardTemplate.PageSettings.PrinterSettings.IsValid == false)
                    )
                {
                    m_cardTemplate.PageSettings.PrinterSettings.PrinterName = null;
                }
                // Can be null when the template carries no page settings.
                return m_cardTemplate.PageSettings;
            }
            set
            {

                // value must not be null, since its PrinterSettings is read below; CardSettings
                // screens out null before it reaches this setter.
                m_cardTemplate.PageSettings = value;
                m_cardTemplate.PageSettings.PrinterSettings = value.PrinterSettings;

                // With the default printer chosen, the remembered name stays empty whatever
                // printer these settings name.
                if (UseDefaultPrinter == false)
                {
                    _printerName = value.PrinterSettings.PrinterName;
                }
                Dirty = true;
            }
        }

        public bool UseDefaultPrinter
        {
            get { return m_useDefaultPrinter; }
            set
            {
                // Also runs when value is false while a remembered name other than empty exists,
                // resetting that name to null so the next PrinterName read derives it from the
                // page settings.
                if ((value != m_useDefaultPrinter) || 
                    ((value == false) && (_printerName != string.Empty)))
                {
                    m_useDefaultPrinter = value;

                    if (value == true)
                    {
                        _printerName = string.Empty;
                    }
                    else
                    {
                        _printerName = null;
                    }
                    Dirty = true;
                }
            }
        }

        /// <summary>
        /// An empty result stands for the default printer; CreatePrintDocument leaves a document's
        /// printer alone in that case.
        /// </summary>
        public string PrinterName
        {
            get 
            {
                // The first read after a reset fills the cache from the template's page settings.
                if (_printerName == null)
                {
                    _printerName = PrinterNameDefaulted();
                }
                else if(UseDefaultPrinter)
                {
                    // Default printer chosen: any cached name is replaced by empty.
                    _printerName = string.Empty;
                }
                return _printerName; 
            }
            set { _printerName = value; Dirty = true; }
        }

        /// <summary>
        /// Printer name from the template's page settings, or empty when there are no settings, no
        /// printer settings or no name.
        /// </summary>
        string PrinterNameDefaulted()
        {
            PageSettings ps = m_cardTemplate.PageSettings;
            if (ps != null)
            {
                PrinterSettings psp = ps.PrinterSettings;
                if (psp != null)
                {
                    if (!string.IsNullOrEmpty(psp.PrinterName))
                    {
                        return psp.PrinterName;
                    }

                }
            }
            return string.Empty;
        }


        /// <summary>
        /// Fill colour of the card outline; when printing, white is not painted at all, leaving the
        /// paper bare.
        /// </summary>
        Color m_backGroundColor = Color.White;

        public Color BackGroundColor
        {
            get { return m_backGroundColor; }
            set
            {
                if (m_backGroundColor != value)
                {
                    m_backGroundColor = value;
                    Invalidate();
                }
            }
        }

        /// <summary>
        /// Adding some property avoid drawing the control layout to the
        /// screen, when setting the width and height in the constructor.
        /// </summary>

        bool m_bSuspend = false;

        /// <summary>
        /// While true, Paint draws the card, grid and stripe but returns before the objects, slot,
        /// trial text and handles, and the background image is not drawn.
        /// </summary>
        public bool LayoutSuspend
        {
            get
            {
                return m_bSuspend;
            }
            set
            {
                m_bSuspend = value;
            }
        }

        bool m_bTrial = false;

        /// <summary>
        /// Draws the EVALUATION overlay on screen and on printed cards alike.
        /// </summary>
        public bool Trial
        {
            get
            {
                return m_bTrial;
            }
            set
            {
                if (m_bTrial != value)
                {
                    m_bTrial = value;
                }
            }
        }

        /// <summary>
        /// Directory where the data is relative to (background images go in this directory).
        /// </summary>
        static string m_strDataDirectory = null;



        /// <summary>
        /// Default crop is card default rect, but on a per image type
        /// </summary>
        static Dictionary<Size, RectangleF> _defaultCrop = new Dictionary<Size, RectangleF>();

        /// <summary>
        /// Shared by every CardCtl in the process. A trailing backslash is trimmed and null is
        /// ignored, so once set it can be changed but never cleared.
        /// </summary>
        public static string DataDirectory
        {
            get
            {
                return m_strDataDirectory;
            }
            set
            {
                // Example: assigning C:\Data\ stores C:\Data; assigning the same value again does
                // nothing.
                if ((m_strDataDirectory != value) && (value != null))
                {
                    if (value.EndsWith("\\"))
                    {
                        value = value.Substring(0, value.Length - 1);
                    }

                    m_strDataDirectory = value;
                }
            }
        }

        /// <summary>
        /// Whether or not to display trace information about this control.
        /// </summary>

        static bool _trace = false;

        /// <summary>
        /// Also switches tracing for the drawing objects, so both layers log together.
        /// </summary>
        public static bool TraceVerbose
        {
            get { return _trace; }
            set
            {
                _trace = value;
                IsiObject.TraceVerbose = _trace;
            }
        }






#region Paint

        /// <summary>
        /// GetDeviceCaps indexes for the printer's unprintable offset from the paper edge, returned
        /// in device pixels.
        /// </summary>
        const int PHYSICALOFFSETX = 112;
        const int PHYSICALOFFSETY = 113;

        [System.Runtime.InteropServices.DllImport("gdi32.dll", SetLastError = false)]
        public static extern int GetDeviceCaps(int hdc, int capindex);

        /// <summary>
        /// Paints the control.
        /// </summary>
        private void CardCtl_Paint(System.Object sender, System.Windows.Forms.PaintEventArgs e)
        {
            Trace.WriteLineIf(_trace, String.Format("CardCtl_Paint {0}", Name), "WeldeVik");
            System.Drawing.Graphics g = e.Graphics;

            // The scale must be set before PaintCard, which then fixes the page unit and
            // translates by Margin; the mouse converters build the same transform so clicks match
            // what is drawn.
            SetGraphicsScale(g);
            Trace.WriteLineIf(_trace, string.Format("PageScale={0}", g.PageScale), "WeldeVik");

            // Text and shape smoothing come from the control's settings on screen and on paper
            // alike.
            g.TextRenderingHint = m_textRenderingHint;
            g.SmoothingMode = m_smoothingMode;

            Trace.WriteLineIf(_trace, "PaintCard with Print=false", "WeldeVik");
            // PaintCard leaves g translated to the card's top-left and clipped to its rounded
            // outline, so the grid, stripe and objects drawn below use card coordinates and are
            // trimmed to the card.
            PaintCard(g, false);

            // The grid shows only while editing is allowed.
            if (Grid && Enabled)
            {
                Trace.WriteLineIf(_trace, "DrawGrid", "WeldeVik");
                DrawGrid(g);
            }

            if (MagEnabled)
            {
                Trace.WriteLineIf(_trace, "DrawMagStripe", "WeldeVik");
                DrawMagStripe(g);
            }

            // While a layout is being set up, the objects and overlays are skipped.
            if (LayoutSuspend)
            {
                // Well...we're done here, folks!  

                Trace.WriteLineIf(_trace, string.Format("Painting complete {0}", Name), "WeldeVik");
                return;
            }

            Trace.WriteLineIf(_trace, "DrawObjects", "WeldeVik");

            // Timer for the trace-only per-object timing below.
            Stopwatch sw = new Stopwatch();

            // Back to front by index, so index 0 is painted last and shows over the others.
            for (int i = m_isiObjectCollection.Count - 1; i >= 0; i--)
            {
                if (_trace)
                {
                    sw.Start();
                }
                try
                {
                    //makes sure the drawing is within the drawing area.
                    RectangleF rTemp = new RectangleF(m_isiObjectCollection[i].Location, m_isiObjectCollection[i].Size);
                    // An object with no overlap with the card is pulled back to (0.25, 0.25) so it
                    // can be reached and edited again; the object's own Location is changed, which
                    // later saves will keep.
                    if (CardLayout == CardLayout.Landscape)
                    {
                        if (m_cardTemplate.m_cardSize.IntersectsWith(IsiObject.NormalizeRect(rTemp)) == false)
                        {
                            m_isiObjectCollection[i].Location = new PointF(0.250f, 0.250f);
                        }
                    }
                    else
                    {
                        // Portrait: the card's width and height are swapped for the overlap check.
                        RectangleF newRect = new RectangleF(CardTemplate.m_cardSize.X, CardTemplate.m_cardSize.Y, CardTemplate.m_cardSize.Height, CardTemplate.m_cardSize.Width);
                        if (newRect.IntersectsWith(IsiObject.NormalizeRect(rTemp)) == false)
                        {
                            m_isiObjectCollection[i].Location = new PointF(0.250f, 0.250f);
                        }
                    }
                    // A failing object is skipped without a message so the rest of the card still
                    // paints.
                    m_isiObjectCollection[i].Paint(this, g);
                }
                catch (Exception)
                {
                }
                finally
                {
                    if (_trace)
                    {
                        sw.Stop();
                        // With tracing on, objects that took more than 50 ms to paint are logged
                        // by type and field name.
                        if (sw.ElapsedMilliseconds > 50)
                        {
                            Trace.WriteLine(string.Format("{0} {1} {2}", m_isiObjectCollection[i].GetType().Name, m_isiObjectCollection[i].FieldName, sw.ElapsedMilliseconds), "WeldeVik");
                        }
                        sw.Reset();
                    }
                }

            }

            // The slot and trial overlays are drawn over the objects.
            if (ShowSlot)
            {
                ShowHitPin(g);
            }

            if (Trial)
            {
                DrawTrial(g);
            }

            // ShowHighlight false hides the handles without dropping the selection.
            if (m_selectedObject != null && ShowHighlight)
            {
                m_selectedObject.DrawHandles(sender, g);
            }
            Trace.WriteLineIf(_trace, string.Format("Painting complete {0}", Name), "WeldeVik");
        }

        /// <summary>
        /// Draws the card's slot as a translucent black bar 0.562 wide and 0.125 high, 0.21875
        /// below the top, centred across: on a 3.370-wide landscape card its left edge is 3.370 / 2
        /// - 0.281 = 1.404. In portrait the card's height is its on-screen width.
        /// </summary>
        void ShowHitPin(Graphics g)
        {
            // Screen only; a printed card never gets the bar.
            if (IsPrinting())
            {
                return;
            }

            RectangleF r;

            if (CardLayout == CardLayout.Landscape)
            {
                r = new RectangleF(
                    new PointF(CardTemplate.CardSize.Width / 2 - 0.281F, 0.21875F),
                    new SizeF(0.562F, 0.125F)
                    );
            }
            else
            {
                r = new RectangleF(
                    new PointF(CardTemplate.CardSize.Height / 2 - 0.281F, 0.21875F),
                    new SizeF(0.562F, 0.125F)
                    );
            }

            try
            {
                g.FillRectangle(new SolidBrush(Color.FromArgb(178, Color.Black)), r.X, r.Y, r.Width, r.Height);
            }
            catch (Exception ex)
            {
                HandleException(ex, "ShowHitPin");
            }
            return;
        }
        /// <summary>
        /// Screen preview of a magnetic stripe, drawn for the CR80_PVC type only.
        /// </summary>
        void DrawMagStripe(Graphics g)
        {
            if (IsPrinting())
            {
                return;
            }

            if (CardType != CardType.CR80_PVC)
            {
                return;
            }

            RectangleF r;
            // Landscape: a 7/16-inch band 0.2 below the top edge, 3.375 long. Portrait: the same
            // band standing upright, its left edge at the card's height less 7/16 and 0.2, e.g.
            // 2.125 - 0.4375 - 0.2 = 1.4875.
            float ypos = 0.2F;

            if (CardLayout == CardLayout.Landscape)
            {
                r = new RectangleF(
                    new PointF(0.0F, ypos),
                    new SizeF(3.375F, 7.0F / 16.0F)
                    );
            }
            else
            {
                r = new RectangleF(
                    new PointF(CardTemplate.CardSize.Height - 7.0F / 16.0F - ypos, 0),
                    new SizeF(7.0F / 16.0F, 3.375F)
                    );
            }

            try
            {
                g.FillRectangle(new SolidBrush(Color.Black), r.X, r.Y, r.Width, r.Height);
            }
            catch (Exception ex)
            {
                HandleException(ex, "ShowHitPin");
            }
            return;
        }




        /// <summary>
        /// Writes EVALUATION across the whole card in a translucent rainbow, turned vertical for
        /// portrait cards.
        /// </summary>
        void DrawTrial(Graphics g)
        {
            RectangleF r;

            if (CardLayout == CardLayout.Landscape)
            {
                r = new RectangleF(
                    CardTemplate.m_cardSize.X,
                    CardTemplate.m_cardSize.Y,
                    CardTemplate.m_cardSize.Width,
                    CardTemplate.m_cardSize.Height
                    );
            }
            else
            {
                r = new RectangleF(
                    CardTemplate.m_cardSize.X,
                    CardTemplate.m_cardSize.Y,
                    CardTemplate.m_cardSize.Height,
                    CardTemplate.m_cardSize.Width
                    );
            }

            string s = "EVALUATION";

            // Font height is half the card's height times the page scale, in inches, so the word
            // grows with the card.
            Font f = new Font("Courier New", CardTemplate.m_cardSize.Height * 0.5F * g.PageScale, GraphicsUnit.Inch);

            StringFormat sf = new StringFormat();

            sf.Alignment = StringAlignment.Center;
            sf.LineAlignment = StringAlignment.Center;

            Brush brush;

            // The measured text block, centred on the card, becomes the gradient's bounds so the
            // colour bands spread across the word itself.
            SizeF size = g.MeasureString(s, f, 1024, sf);

            if (CardLayout == CardLayout.Landscape)
            {
                brush = new LinearGradientBrush(
                    new RectangleF((r.Width - size.Width) / 2, (r.Height - size.Height) / 2, size.Width, size.Height),
                    Color.Black,
                    Color.Black,
                    0,
                    false);
            }
            else
            {
                brush = new LinearGradientBrush(
                    new RectangleF((r.Height - size.Width) / 2, (r.Width - size.Height) / 2, size.Height, size.Width),
                    Color.Black,
                    Color.Black,
                    0,
                    false);
            }

            ColorBlend cb = new ColorBlend();

            // Seven evenly spaced stops, 0, 1/6, 2/6 through 5/6, and 1, one for each colour
            // below.
            cb.Positions = new float[7];
            cb.Positions[0] = 0.0F;
            for (int i = 1; i <= 5; i++)
            {
                cb.Positions[i] = ((1.0F / 6.0F) * i);
            }
            cb.Positions[6] = 1.0F;

            // Alpha 130 of 255 keeps the card visible through the text.
            int alpha = 130;

            cb.Colors = new Color[7]{
					Color.FromArgb(alpha,Color.Red),
					Color.FromArgb(alpha,Color.Orange),
					Color.FromArgb(alpha,Color.Yellow),
					Color.FromArgb(alpha,Color.Green),
					Color.FromArgb(alpha,Color.Blue),
					Color.FromArgb(alpha,Color.Indigo),
					Color.FromArgb(alpha,Color.Violet)
				};

            ((LinearGradientBrush)brush).InterpolationColors = cb;

            if (CardLayout == CardLayout.Landscape)
            {
                g.DrawString(s, f, brush, r, sf);
            }
            else
            {
                // Vertical text so the word runs along the long side of a portrait card.
                sf.FormatFlags = StringFormatFlags.DirectionVertical;
                g.DrawString(s, f, brush, r, sf);
            }

            return;
        }

        /// <summary>
        /// Draws faint lines every GridSize units across the clip area, vertical then horizontal,
        /// skipping any line at exactly 0, which lies on the card's edge.
        /// </summary>
        private void DrawGrid(Graphics g)
        {

            // Steps below 0.01 are raised to 0.01 so the loops stay bounded.
            if (GridSize < 0.01)
            {
                GridSize = 0.01F;
            }
            float i;
            for (i = g.ClipBounds.Left / GridSize * GridSize; i < g.ClipBounds.Right; i += GridSize)
            {
                if (i != 0)
                {
                    g.DrawLine(gridPen, i, g.ClipBounds.Top, i, g.ClipBounds.Bottom);
                }
            }
            for (i = g.ClipBounds.Top / GridSize * GridSize; i < g.ClipBounds.Bottom; i += GridSize)
            {
                if (i != 0)
                {
                    g.DrawLine(gridPen, g.ClipBounds.Left, i, g.ClipBounds.Right, i);
                }
            }
        }

        /// <summary>
        /// A 0.001 width in the page unit draws as a one-pixel line at any scale; the colour is
        /// half-transparent light green.
        /// </summary>
        Pen gridPen = new Pen(Color.FromArgb(128, Color.LightGreen), 0.001F);

        /// <summary>
        /// True only while PrintCard or PrintCardMulti is drawing; painting code reads it to leave
        /// out screen aids and to apply printer offsets.
        /// </summary>
        bool m_bPrinting = false;

        /// <summary>
        /// Sends the mag stripe text of every text field that has a track to the printer.
        /// </summary>
        /// <param name="g"></param>
        public void PrintMagStripe(Graphics g)
        {
            // Each text or multi-field whose track number is above 0 sends its own data; how it
            // reaches the printer is up to SendMagInfoToPrinter.
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if (io is TextRect || io is MultiField)
                {
                    if (((TextRect)io).MagStripe > 0)
                    {
                        ((TextRect)io).SendMagInfoToPrinter(this, g);
                    }
                }
            }
        }

        public bool IsPrinting()
        {
            return m_bPrinting;
        }

        /// <summary>
        /// Prints the card with rounded corners at a page scale of 1.
        /// </summary>
        /// <param name="g"></param>
        /// <param name="PrintPreview"></param>
        public void PrintCard(Graphics g, bool PrintPreview)
        {
            // Page scale 1: printed cards are drawn at their true size, not at the on-screen fit.
            g.PageScale = 1;
            // Set before PaintCard and the object loop so both know they are drawing for a
            // printer.
            m_bPrinting = true;

            g.TextRenderingHint = m_textRenderingHint;
            g.SmoothingMode = m_smoothingMode;

            // PrintPreview becomes PaintCard's print argument: when true, the printer's hardware
            // offsets are not subtracted.
            PaintCard(g, PrintPreview);

            for (int i = m_isiObjectCollection.Count - 1; i >= 0; i--)
            {
                m_isiObjectCollection[i].Paint(this, g);
            }
            m_bPrinting = false;

            // The trial text is drawn after the printing flag is cleared.
            if (Trial)
            {
                DrawTrial(g);
            }
        }

        /// <summary>
        /// Prints the card, optionally without rounded corners.
        /// </summary>
        /// <param name="g"></param>
        /// <param name="PrintPreview"></param>
        /// <param name="RoundedCorners"></param>
        /// <remarks>
        /// If you didn't want rounded corners, you could probably use this for nup printing.
        /// </remarks>
        public void PrintCardMulti(Graphics g, bool PrintPreview, bool RoundedCorners)
        {
            // Same sequence as PrintCard, but through the PaintCard overload that can square the
            // corners and does not move the card by its margins, so placement comes from the
            // caller's transform.
            g.PageScale = 1;
            m_bPrinting = true;

            g.TextRenderingHint = m_textRenderingHint;
            g.SmoothingMode = m_smoothingMode;

            PaintCard(g, PrintPreview, RoundedCorners);

            for (int i = m_isiObjectCollection.Count - 1; i >= 0; i--)
            {
                m_isiObjectCollection[i].Paint(this, g);
            }
            m_bPrinting = false;

            if (Trial)
            {
                DrawTrial(g);
            }
        }

        /// <summary>
        /// Screen rectangle covered by the card.
        /// </summary>
        /// <returns></returns>
        Rectangle CardScreenBounds()
        {
            // Builds a Graphics with the same scale, unit and Margin offset as painting, maps the
            // card's two corners from card units to device pixels, then to the screen. Mouse
            // presses use the result as Cursor.Clip so a drag can't leave the card.
            Graphics g1 = this.CreateGraphics();
            SetGraphicsScale(g1);
            SetDefaultGraphicsSettings(g1);

            g1.TranslateTransform(Margin, Margin);

            float cardWidth;
            float cardHeight;

            cardWidth = m_cardTemplate.m_cardSize.Width;
            cardHeight = m_cardTemplate.m_cardSize.Height;

            RectangleF cRect;
            // Portrait swaps width and height.
            if (m_cardLayout == CardLayout.Landscape)
            {
                cRect = new RectangleF(0, 0, cardWidth, cardHeight);
            }
            else
            {
                cRect = new RectangleF(0, 0, cardHeight, cardWidth);
            }

            PointF[] pf = new PointF[2];
            pf[0] = new PointF(0, 0);
            pf[1] = new PointF(cRect.Width, cRect.Height);

            // Converts to Device space from World space, destination first.
            IsiObject.TransformPoints(g1, CoordinateSpace.Device, CoordinateSpace.World, pf);
            g1.Dispose();

            Rectangle cr = new Rectangle((int)pf[0].X, (int)pf[0].Y, (int)(pf[1].X - pf[0].X), (int)(pf[1].Y - pf[0].Y));

            // Client pixels to screen pixels, as Cursor.Clip expects.
            cr = RectangleToScreen(cr);
            return cr;
        }

        /// <summary>
        /// Returns the page scale at which the card plus Margin on every side just fits the
        /// control. At 96 dpi a 3.370 by 2.125 card is 323.5 by 204 pixels, 347.5 by 228 with 0.125
        /// margins; a 496 by 448 control gives 496 / 347.5 = 1.427 across and 448 / 228 = 1.965
        /// down, and the smaller, 1.427, is returned.
        /// </summary>
        float GetGraphicsScale(Graphics g1)
        {
            RectangleF cRect;

            float cardWidth;
            float cardHeight;

            float fitWidth;
            float fitHeight;
            float dpix;
            float dpiy;

            dpix = g1.DpiX;  //  96 Pixels in an Inch  
            dpiy = g1.DpiY;  //  96 Pixels in an Inch

            cardWidth = m_cardTemplate.m_cardSize.Width * dpix;
            cardHeight = m_cardTemplate.m_cardSize.Height * dpiy;

            if (m_cardLayout == CardLayout.Landscape)
            {
                cRect = new RectangleF(0, 0, cardWidth, cardHeight);
            }
            else
            {
                cRect = new RectangleF(0, 0, cardHeight, cardWidth);
            }

            // Inflate grows every side, so the margin counts twice in each dimension.
            cRect.Inflate(Margin * dpix, Margin * dpiy);

            fitWidth = Size.Width / cRect.Width;
            fitHeight = Size.Height / cRect.Height;

            // The smaller ratio wins so both dimensions fit.
            if (fitHeight > fitWidth)
            {
                return fitWidth;
            }
            else
            {
                return fitHeight;
            }
        }
       
        /// <summary>
        /// Sets the card's scale on g. libgdiplus ignores the page scale of inch and millimetre units,
        /// so under Mono the scale goes into the world transform, which it applies.
        /// </summary>
        void SetGraphicsScale(Graphics g)
        {
            float scale = GetGraphicsScale(g);
            if (IsiObject.OnMono) g.ScaleTransform(scale, scale);
            else g.PageScale = scale;
        }

        /// <summary>Graphics.ResetTransform, keeping under Mono the card's scale that the transform carries there.</summary>
        static void ResetTransform(Graphics g, Matrix scale)
        {
            if (IsiObject.OnMono) g.Transform = scale;
            else g.ResetTransform();
        }

        /// <summary>
        /// Page unit for the coordinate converters; it must match what PaintCard sets so clicks and
        /// drawing agree.
        /// </summary>
        void SetDefaultGraphicsSettings(Graphics g)
        {
            if (m_gridUnits == GridUnits.Inch)
            {
                g.PageUnit = GraphicsUnit.Inch;
            }
            else
            {
                g.PageUnit = GraphicsUnit.Millimeter;
            }
        }

        /// <summary>
        /// Draws the card outline, shadow, fill, background image and on-screen labels, and leaves
        /// g translated to the card's top-left and clipped to its rounded outline for the caller's
        /// objects. print true keeps a printer's hardware offsets in; PrintCard passes its preview
        /// flag here.
        /// </summary>
        void PaintCard(Graphics g, bool print)
        {
            // Under Mono the current transform carries the card's scale; it is kept so
            // ResetTransform can put it back rather than clearing it.
            Matrix scale = IsiObject.OnMono ? g.Transform : null;
            try
            {
                float cardWidth;
                float cardHeight;
                float radius;
                float fontSize;
                if (m_bPrinting)
                {
                    Trace.TraceInformation("Gridunits = {0}", m_gridUnits);
                }
                if (m_gridUnits == GridUnits.Inch)
                {
                    g.PageUnit = GraphicsUnit.Inch;
                    // Corner radius of 0.125 inch; the watermark font is half an inch times the
                    // page scale.
                    radius = 0.125F;
                    fontSize = 0.5F * g.PageScale;

                    cardWidth = m_cardTemplate.m_cardSize.Width;
                    cardHeight = m_cardTemplate.m_cardSize.Height;


                }
                else
                {
                    // Millimetre mode multiplies each inch value by 25.4, so a 3.370 card becomes
                    // about 85.6 mm wide.
                    float MMInInch = 25.4F;
                    g.PageUnit = GraphicsUnit.Millimeter;
                    radius = 0.125F * MMInInch;
                    fontSize = 0.5F * MMInInch * g.PageScale;

                    cardWidth = m_cardTemplate.m_cardSize.Width * MMInInch;
                    cardHeight = m_cardTemplate.m_cardSize.Height * MMInInch;
                }

                // Font in the page unit, used for the watermark text.
                using (Font f = new Font(Font.Name, fontSize, g.PageUnit))
                {
                    float x = 0;
                    float y = 0;
                    RectangleF r;

                    if (m_bPrinting)
                    {
                        Trace.TraceInformation("Card Width + Height = {0} {1}", cardWidth, cardHeight);
                    }
                    int physical_offsetx = 0;
                    int physical_offsety = 0;

                    // On a real print, asks the printer how far its printable area starts from the
                    // paper edge.
                    if (m_bPrinting && !print)
                    {
                        IntPtr hdc = g.GetHdc();
                        physical_offsetx = GetDeviceCaps(hdc.ToInt32(), PHYSICALOFFSETX);
                        physical_offsety = GetDeviceCaps(hdc.ToInt32(), PHYSICALOFFSETY);
                        Trace.TraceInformation(string.Format("physical offsets: {0}, {1}", physical_offsetx, physical_offsety));
                        g.ReleaseHdc(hdc);
                    }

                    // Device pixels over dots per inch gives inches: 30 pixels at 300 dpi is 0.1
                    // inch, taken off the template margin so the card lands where the template
                    // says on the paper.
                    float physicalMarginLeft = (((float)physical_offsetx) / g.DpiX);
                    float physicalMarginTop = ((float)physical_offsety) / g.DpiY;

                    // Landscape places the card at the left margin across and the top margin down;
                    // portrait uses the top margin across and the left margin down, each plus its
                    // template shift.
                    if (m_cardLayout == CardLayout.Landscape)
                    {
                        r = new RectangleF(0, 0, cardWidth, cardHeight);
                        x = m_cardTemplate.m_marginLeft - physicalMarginLeft + m_cardTemplate.m_marginShiftLeft;
                        y = m_cardTemplate.m_marginTop - physicalMarginTop + m_cardTemplate.m_marginShiftTop;
                    }
                    else
                    {
                        r = new RectangleF(0, 0, cardHeight, cardWidth);
                        x = m_cardTemplate.m_marginTop - physicalMarginLeft + m_cardTemplate.m_marginShiftTop;
                        y = m_cardTemplate.m_marginLeft - physicalMarginTop + m_cardTemplate.m_marginShiftLeft;
                    }

                    if (m_bPrinting)
                    {
                        Trace.TraceInformation(string.Format("m_bPrinting = {0}, print = {1}, OverBleed = {2}", m_bPrinting, print, OverBleed));
                    }
                    // Bleed on a real print: the card rectangle grows 0.05 on every side, so 3.370
                    // by 2.125 becomes 3.470 by 2.225 starting at -0.05, and fill and image run
                    // past the cut edge. The transform is restored at once; the final offset is
                    // applied below.
                    if (m_bPrinting && !print && OverBleed)
                    {
                        g.TranslateTransform(x, y);
                        r.Inflate(0.05F, 0.05F);

                        ResetTransform(g, scale);
                    }

                    // The path is built from r, so on a bleed print the outline and clip include
                    // the extra 0.05.
                    using (GraphicsPath path = RoundedRect(r, radius))
                    {
                        // Shadow: the same outline at 90 of 255 alpha, offset by Margin plus
                        // Shadow and drawn first, so the card covers all of it except a strip
                        // along the bottom and right.
                        if ((!m_bPrinting) && (Shadow > 0))
                        {
                            g.TranslateTransform(Margin + Shadow, Margin + Shadow);

                            using (SolidBrush a = new SolidBrush(Color.FromArgb(90, m_shadowColor)))
                            {
                                g.FillPath(a, path);
                            }
                            ResetTransform(g, scale);
                        }
                        // On screen the card sits Margin in from the control's corner; when
                        // printing it moves to the paper position computed above.
                        if (!m_bPrinting)
                        {
                            g.TranslateTransform(Margin, Margin);
                        }
                        else
                        {
                            Trace.TraceInformation(string.Format("Translating graphics to {0}.", new PointF(x, y)));
                            g.TranslateTransform(x, y);
                        }

                        // The clip stays set after this method returns, so everything the caller
                        // draws is trimmed to the card's outline.
                        using (Region rg = new Region(path))
                            g.Clip = rg;

                        // White is not painted on paper; any other colour, and every screen paint,
                        // fills the outline.
                        if (BackGroundColor != Color.White || !m_bPrinting)
                        {
                            using (SolidBrush b = new SolidBrush(BackGroundColor))
                            {
                                g.FillPath(b, path);
                            }
                        }

                    }

                    using (StringFormat sf = new StringFormat())
                    {
                        sf.Alignment = StringAlignment.Center;

                        // Watermark text centred on the card, on screen and while enabled only.
                        if (!m_bPrinting && m_bWaterMark && Enabled)
                        {
                            sf.LineAlignment = StringAlignment.Center;
                            using (SolidBrush brush = new SolidBrush(Color.LightGray))
                            {

                                IsiObject.DrawString(g, m_waterMarkText, f, brush, r, sf);
                            }
                        }

                        using (SolidBrush brush = new SolidBrush(Color.Red))
                        {
                            // On screen, a background that is named but missing from DataDirectory
                            // is flagged with red text in the card's centre.
                            if ((!m_bPrinting) && !string.IsNullOrEmpty(m_cardBackgroundFile)
                                && (File.Exists(Path.Combine(DataDirectory, m_cardBackgroundFile)) == false))
                            {
                                sf.Alignment = StringAlignment.Center;
                                IsiObject.DrawString(g, "no image", Font, brush, r, sf);
                            }


                            if (!string.IsNullOrEmpty(m_cardBackgroundFile) && CardBackground != m_cardBackgroundFile)
                            {
                                CardBackground = m_cardBackgroundFile;
                            }

                            // The image is drawn 0.01 beyond each edge and the clip trims it back
                            // to the outline; the growth is undone after the image is drawn.
                            r.Inflate(0.01F, 0.01F);

                            // Nothing to draw without a decoded image or while the layout is
                            // suspended.
                            if ((m_cardBackground != null) && (LayoutSuspend == false))
                            {
                                //test Transparency code
                                if (m_backgroundTransparency != 1F)
                                {
                                    // Three destination points, top-left, top-right and
                                    // bottom-left, place the whole image over r; DrawImage works
                                    // out the fourth corner.
                                    PointF p1 = new PointF(r.Left, r.Top);
                                    PointF p2 = new PointF(r.Right, r.Top);
                                    PointF p3 = new PointF(r.Left, r.Bottom);

                                    PointF[] pp = new PointF[] { p1, p2, p3 };

                                    // only rebuild the color matrix when the transparency changes
                                    if (m_backgroundTransparency != last_backgroundTransparency)
                                    {
                                        // last_backgroundTransparency starts at 2, a value this
                                        // branch never sees, so the first transparent paint always
                                        // builds the matrix.
                                        last_backgroundTransparency = m_backgroundTransparency;
                                        values[0] = new float[] { 1, 0, 0, 0, 0 };
                                        values[1] = new float[] { 0, 1, 0, 0, 0 };
                                        values[2] = new float[] { 0, 0, 1, 0, 0 };
                                        // Alpha row: each pixel's alpha is multiplied by the
                                        // transparency, so 255 at 0.4 becomes 102, while red,
                                        // green and blue pass unchanged.
                                        values[3] = new float[] { 0, 0, 0, m_backgroundTransparency, 0 };
                                        values[4] = new float[] { 0, 0, 0, 0, 1 };
                                        if (imageAttr == null)
                                        {
                                            imageAttr = new ImageAttributes();
                                        }

                                        // Applies to bitmaps only, which covers the background
                                        // image.
                                        imageAttr.SetColorMatrix(new ColorMatrix(values), ColorMatrixFlag.Default,
                                            ColorAdjustType.Bitmap);
                                    }

                                    if (imageAttr != null)
                                    {
                                        g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                                        try
                                        {
                                            g.DrawImage(
                                                m_cardBackground,
                                                pp,
                                                new RectangleF(0, 0, m_cardBackground.Width, m_cardBackground.Height),
                                                GraphicsUnit.Pixel,
                                                imageAttr);
                                        }
                                        catch (Exception ex)
                                        {
                                            // Drawing failures are logged, not shown, so a bad
                                            // background does not stop the card from painting.
                                            Trace.TraceError(string.Format("Exception attempting to draw background image as configured {0}: {1}", Path.GetFileName(m_cardBackgroundFile), ex.Message));
                                            try
                                            {
                                                // One retry: an image not in 32-bit ARGB is redrawn
                                                // through GetThumbnailImage at its own size and the
                                                // result replaces the field's image before drawing
                                                // again.
                                                if (m_cardBackground.PixelFormat != PixelFormat.Format32bppArgb)
                                                {
                                                    m_cardBackground = m_cardBackground.GetThumbnailImage(m_cardBackground.Width, m_cardBackground.Height, null, IntPtr.Zero);
                                                }
                                                g.DrawImage(
                                                    m_cardBackground,
                                                    pp,
                                                    new RectangleF(0, 0, m_cardBackground.Width, m_cardBackground.Height),
                                                    GraphicsUnit.Pixel,
                                                    imageAttr);
                                            }
                                            catch (Exception exs)
                                            {
                                                Trace.TraceError(string.Format("Exception attempting to draw background image as configured (round #2) {0}: {1}", Path.GetFileName(m_cardBackgroundFile), exs.Message));
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    //non-transparency code
                                    g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                                    try
                                    {
                                        g.DrawImage(m_cardBackground, r);
                                    }
                                    catch (Exception ex)
                                    {
                                        Trace.TraceError(string.Format("Exception attempting to draw background image as configured {0}: {1}", Path.GetFileName(m_cardBackgroundFile), ex.Message));
                                        try
                                        {
                                            if (m_cardBackground.PixelFormat != PixelFormat.Format32bppArgb)
                                            {
                                                m_cardBackground = m_cardBackground.GetThumbnailImage(m_cardBackground.Width, m_cardBackground.Height, null, IntPtr.Zero);
                                            }
                                            g.DrawImage(m_cardBackground, r);
                                        }
                                        catch (Exception ex2)
                                        {
                                            Trace.TraceError(string.Format("Exception attempting to draw background image as configured (round #2) {0}: {1}", Path.GetFileName(m_cardBackgroundFile), ex2.Message));
                                        }

                                    }
                                }
                            }

                            // Card rectangle back to its real size for the text below.
                            r.Inflate(-0.01F, -0.01F);

                            // On screen: card type name along the top edge and printer name along
                            // the bottom, both in red.
                            if ((!m_bPrinting) && m_bWaterMark && (Enabled) && (LayoutSuspend == false))
                            {
                                sf.LineAlignment = StringAlignment.Near;

                                IsiObject.DrawString(g, CardTypeUtilities.GetCardNameFromType(CardType), Font, brush, r, sf);

                                // PrinterName is read through the property, which may fill its
                                // cached name on this first read.
                                if (string.IsNullOrEmpty(PrinterName) == false)
                                {
                                    sf.LineAlignment = StringAlignment.Far;
                                    sf.Alignment = StringAlignment.Center;

                                    IsiObject.DrawString(g, PrinterName, Font, brush, r, sf);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any drawing failure is shown in a message box titled Paint Card.
                HandleException(ex, "Paint Card");
            }
        }

        /// <summary>
        /// Image attributes holding the current colour matrix, shared by both PaintCard overloads
        /// and rebuilt only when the transparency changes.
        /// </summary>
        private ImageAttributes imageAttr;
        /// <summary>
        /// Transparency the matrix was last built for; 2 means none has been built.
        /// </summary>
        float last_backgroundTransparency = 2F;
        /// <summary>
        /// Rows of the 5 by 5 colour matrix, refilled in place each time it is rebuilt.
        /// </summary>
        private float[][] values = new float[5][];

        /// <summary>
        /// Printing variant: fills and clips the card outline at g's current origin,
        /// square-cornered when asked, and draws the background image; no shadow, labels or margin
        /// placement. Unlike the screen path it fills even a white background.
        /// </summary>
        void PaintCard(Graphics g, bool print, bool RoundedCorners)
        {
            try
            {
                float cardWidth;
                float cardHeight;
                float radius;

                if (m_gridUnits == GridUnits.Inch)
                {
                    g.PageUnit = GraphicsUnit.Inch;

                    if (RoundedCorners)
                    {
                        radius = 0.125F;
                    }
                    else
                    {
                        // 0.001 makes RoundedRect raise the diameter to its 0.002 floor, a corner
                        // small enough to print as square.
                        radius = .001f;
                    }

                    cardWidth = m_cardTemplate.m_cardSize.Width;
                    cardHeight = m_cardTemplate.m_cardSize.Height;
                }
                else
                {
                    g.PageUnit = GraphicsUnit.Millimeter;
                    float MMInInch = 25.4F;

                    if (RoundedCorners)
                    {
                        radius = 0.125F * MMInInch;
                    }
                    else
                    {
                        radius = .001f;
                    }

                    cardWidth = m_cardTemplate.m_cardSize.Width * MMInInch;
                    cardHeight = m_cardTemplate.m_cardSize.Height * MMInInch;
                }

                if (m_bPrinting && !print)
                {
                    IntPtr hdc = g.GetHdc();
                    int physical_offsetx = GetDeviceCaps(hdc.ToInt32(), PHYSICALOFFSETX);
                    int physical_offsety = GetDeviceCaps(hdc.ToInt32(), PHYSICALOFFSETY);
                    g.ReleaseHdc(hdc);
                }

                RectangleF cardRect;

                if (m_cardLayout == CardLayout.Landscape)
                {
                    cardRect = new RectangleF(0, 0, cardWidth, cardHeight);
                }
                else
                {
                    cardRect = new RectangleF(0, 0, cardHeight, cardWidth);
                }

                using (StringFormat sf = new StringFormat())
                {
                    sf.Alignment = StringAlignment.Center;
                    // Bleed grows the card 0.05 on each side on a real print with OverBleed set.
                    if (m_bPrinting && !print && OverBleed)
                    {
                        cardRect.Inflate(0.05F, 0.05F);
                    }

                    using (GraphicsPath path = RoundedRect(cardRect, radius))
                    {
                        using (Region rg = new Region(path))
                            g.Clip = rg;

                        using (SolidBrush b = new SolidBrush(BackGroundColor))
                        {
                            g.FillPath(b, path);
                        }
                    }

                    // Reloads the background when a file is named but no image is decoded yet.
                    if (m_cardBackgroundFile != "" && m_cardBackground == null)
                    {
                        CardBackground = m_cardBackgroundFile;
                    }

                    // Image drawn 0.01 beyond the edges; the clip trims it.
                    cardRect.Inflate(0.01F, 0.01F);

                    if ((m_cardBackground != null) && (LayoutSuspend == false))
                    {
                        //test Transparency code
                        if (m_backgroundTransparency != 1F)
                        {
                            PointF p1 = new PointF(cardRect.Left, cardRect.Top);
                            PointF p2 = new PointF(cardRect.Right, cardRect.Top);
                            PointF p3 = new PointF(cardRect.Left, cardRect.Bottom);

                            PointF[] pp = new PointF[] { p1, p2, p3 };

                            // only rebuild the color matrix when the transparency changes
                            if (m_backgroundTransparency != last_backgroundTransparency)
                            {
                                last_backgroundTransparency = m_backgroundTransparency;
                                values[0] = new float[] { 1, 0, 0, 0, 0 };
                                values[1] = new float[] { 0, 1, 0, 0, 0 };
                                values[2] = new float[] { 0, 0, 1, 0, 0 };
                                values[3] = new float[] { 0, 0, 0, m_backgroundTransparency, 0 };
                                values[4] = new float[] { 0, 0, 0, 0, 1 };
                                if (imageAttr == null)
                                {
                                    imageAttr = new ImageAttributes();
                                }

                                imageAttr.SetColorMatrix(new ColorMatrix(values), ColorMatrixFlag.Default,
                                    ColorAdjustType.Bitmap);
                            }

                            if (imageAttr != null)
                            {
                                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                                g.DrawImage(
                                    m_cardBackground,
                                    pp,
                                    new RectangleF(0, 0, m_cardBackground.Width, m_cardBackground.Height),
                                    GraphicsUnit.Pixel,
                                    imageAttr);
                            }
                        }
                        else
                        {
                            //non-transparency code
                            g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                            g.DrawImage(m_cardBackground, cardRect);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, "Paint Card2");
            }
        }

        /// <summary>
        /// Outline with quarter-circle corners built clockwise from the top-left: one
        /// diameter-sized box is moved to each corner in turn and an arc added in it. With radius
        /// 0.125 each box is 0.25 square. The caller owns and disposes the path.
        /// </summary>
        GraphicsPath RoundedRect(RectangleF bounds, float radius)
        {
            float diameter = radius + radius;

            // Diameter is at least 0.002 so a zero or tiny radius still gives valid arcs.
            if (diameter < 0.002F)
            {
                diameter = 0.002F;
            }
            RectangleF arc = new RectangleF(0, 0, diameter, diameter);
            GraphicsPath path = new GraphicsPath();

            // top left
            arc.X = bounds.X;
            arc.Y = bounds.Y;
            path.AddArc(arc, 180, 90);

            // top right
            arc.X += bounds.Width - diameter;
            path.AddArc(arc, 270, 90);

            // bottom right
            arc.Y += bounds.Height - diameter;
            path.AddArc(arc, 0, 90);

            // bottom left
            arc.X = bounds.X;
            path.AddArc(arc, 90, 90);

            // Closing the figure adds the straight sides between the arcs.
            path.CloseFigure();

            return path;
        }

        /// <summary>
        /// Invalidates the whole client so the card is redrawn at the scale for the new size.
        /// </summary>
        void CardCtl_Resize(object sender, System.EventArgs e)
        {
            Invalidate(ClientRectangle);
        }

        /// <summary>
        /// Maps a mouse pixel to card units with the same scale, unit and Margin offset Paint uses.
        /// At scale 1.427 in inches on a 96 dpi screen, pixel x 100 is 100 / 96 / 1.427 = 0.730
        /// inch, less the 0.125 margin, so 0.605.
        /// </summary>
        PointF ConvertDeviceToLogical(int x, int y)
        {
            using (Graphics g1 = this.CreateGraphics())
            {
                SetGraphicsScale(g1);
                SetDefaultGraphicsSettings(g1);

                g1.TranslateTransform(Margin, Margin);

                PointF[] pf = new PointF[1] { new PointF(x, y) };

                // To World space from Device space.
                IsiObject.TransformPoints(g1, CoordinateSpace.World, CoordinateSpace.Device, pf);
                return pf[0];
            }
        }

        /// <summary>
        /// Opposite of the converter above: card units to device pixels.
        /// </summary>
        PointF ConvertLogicalToDevice(PointF pIn)
        {
            Graphics g1 = this.CreateGraphics();
            SetGraphicsScale(g1);
            SetDefaultGraphicsSettings(g1);

            g1.TranslateTransform(Margin, Margin);

            PointF[] pf = new PointF[1] { pIn };

            IsiObject.TransformPoints(g1, CoordinateSpace.Device, CoordinateSpace.World, pf);
            g1.Dispose();
            return pf[0];
        }

        /// <summary>
        /// Maps a pixel rectangle's top-left and bottom-right corners to card units; the rectangle
        /// AddObject overloads take the object's size from the difference between the two.
        /// </summary>
        PointF[] ConvertDeviceToLogical(Rectangle pIn)
        {
            Graphics g1 = this.CreateGraphics();
            SetGraphicsScale(g1);
            SetDefaultGraphicsSettings(g1);

            g1.TranslateTransform(Margin, Margin);

            PointF[] pf = new PointF[2] { new PointF(pIn.X, pIn.Y), new PointF(pIn.X + pIn.Width, pIn.Y + pIn.Height) };

            IsiObject.TransformPoints(g1, CoordinateSpace.World, CoordinateSpace.Device, pf);
            g1.Dispose();
            return pf;
        }

#endregion

#region Context Menu Handlers

        private void CardCtl_Enter(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// Losing focus drops the selection so handles are not drawn on an inactive card.
        /// </summary>
        private void CardCtl_Leave(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                m_selectedObject = null;
                Invalidate();
            }
        }

        /// <summary>
        /// Delete and the arrow keys are handled here rather than in KeyDown so arrows move objects
        /// instead of moving focus to another control. Each of these keys returns true even with
        /// nothing selected, which keeps it from reaching the form.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // delete on a control
            if (Enabled)
            {
                bool bControl = ((keyData & Keys.Control) == Keys.Control);
                bool bShift = ((keyData & Keys.Shift) == Keys.Shift);

                // Matched on the whole key data, so only the listed modifier combinations are
                // handled and anything with Alt goes to the base class.
                switch (keyData)
                {
                    case Keys.Delete:
                        if (m_selectedObject != null)
                        {
                            // Removal clears the selection because the object is gone.
                            m_isiObjectCollection.RemoveObject(m_selectedObject);
                            m_selectedObject = null;
                            m_bDirty = true;
                            Invalidate();
                        }
                        return true;
                    // alt+up etc are reserved by Windows
                    // so we have to use shift or control
                    case Keys.Up:
                    case Keys.Up | Keys.Shift:
                    case Keys.Up | Keys.Control:
                    case Keys.Up | Keys.Shift | Keys.Control:
                        // Steps with GridSize 0.125: plain 0.125, Control 0.0125, Shift 0.0625,
                        // Control with Shift 0.00625. The Shift forms go through MoveDeltaSize,
                        // the plain and Control forms through MoveDelta.
                        if (m_selectedObject != null)
                        {
                            if (bControl && bShift)
                            {
                                // extra fine move
                                float dFine = GridSize / 20F;

                                // For an image holding a file the fine step is passed on both
                                // axes, not only along the arrow's direction.
                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(-dFine, -dFine), new SizeF(-dFine, -dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(0, -dFine), new SizeF(0, -dFine));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(0, -dFine), new SizeF(0, -dFine));
                                }
                            }
                            else if (bShift)
                            {
                                // fine move
                                float dFine = GridSize / 2F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(-dFine, -dFine), new SizeF(-dFine, -dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(0, -dFine), new SizeF(0, -dFine));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(0, -dFine), new SizeF(0, -dFine));
                                }
                            }
                            else if (bControl)
                            {
                                //ultra fine move
                                m_selectedObject.MoveDelta(new SizeF(0, -GridSize / 10));
                            }
                            else
                            {
                                // control nor shift, nudge up...
                                m_selectedObject.MoveDelta(new SizeF(0, -GridSize));
                            }
                            // Set through the field; the Dirty setter would only store the same
                            // value.
                            m_bDirty = true;
                            Invalidate();
                        }
                        return true;
                    // alt+down etc is reserved by Windows
                    case Keys.Down:
                    case Keys.Down | Keys.Shift:
                    case Keys.Down | Keys.Control:
                    case Keys.Down | Keys.Shift | Keys.Control:
                        // Mirror of the Up case with positive vertical steps.
                        if (m_selectedObject != null)
                        {
                            if (bControl && bShift)
                            {
                                // extra fine move
                                float dFine = GridSize / 20F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(dFine, dFine), new SizeF(dFine, dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(0, dFine), new SizeF(0, dFine));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(0, dFine), new SizeF(0, dFine));
                                }
                            }
                            else if (bShift)
                            {
                                // fine move
                                float dFine = GridSize / 2F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(dFine, dFine), new SizeF(dFine, dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(0, dFine), new SizeF(0, dFine));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(0, dFine), new SizeF(0, dFine));
                                }
                            }
                            else if (bControl)
                            {
                                //ultra fine move
                                m_selectedObject.MoveDelta(new SizeF(0, GridSize / 10));
                            }
                            else
                            {
                                // control nor shift, nudge down...
                                m_selectedObject.MoveDelta(new SizeF(0, GridSize));
                            }
                            m_bDirty = true;
                            Invalidate();
                        }
                        return true;
                    case Keys.Left:
                    case Keys.Left | Keys.Shift:
                    case Keys.Left | Keys.Control:
                    case Keys.Left | Keys.Shift | Keys.Control:
                        // Same rules along the horizontal axis, moving left with negative steps.
                        if (m_selectedObject != null)
                        {
                            if (bControl && bShift)
                            {
                                // extra fine move
                                float dFine = GridSize / 20F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(-dFine, -dFine), new SizeF(-dFine, -dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(-dFine, 0), new SizeF(-dFine, 0));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(-dFine, 0), new SizeF(-dFine, 0));
                                }
                            }
                            else if (bShift)
                            {
                                // fine move
                                float dFine = GridSize / 2F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(-dFine, -dFine), new SizeF(-dFine, -dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(-dFine, 0), new SizeF(-dFine, 0));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(-dFine, 0), new SizeF(-dFine, 0));
                                }
                            }
                            else if (bControl)
                            {
                                //ultra fine move
                                m_selectedObject.MoveDelta(new SizeF(-GridSize / 10, 0));
                            }
                            else
                            {
                                // control nor shift, nudge left...
                                m_selectedObject.MoveDelta(new SizeF(-GridSize, 0));
                            }
                            m_bDirty = true;
                            Invalidate();
                        }
                        return true;
                    case Keys.Right:
                    case Keys.Right | Keys.Shift:
                    case Keys.Right | Keys.Control:
                    case Keys.Right | Keys.Shift | Keys.Control:
                        // Same rules moving right with positive horizontal steps.
                        if (m_selectedObject != null)
                        {
                            if (bControl && bShift)
                            {
                                // extra fine move
                                float dFine = GridSize / 20F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(dFine, dFine), new SizeF(dFine, dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(dFine, 0), new SizeF(dFine, 0));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(dFine, 0), new SizeF(dFine, 0));
                                }
                            }
                            else if (bShift)
                            {
                                // fine move
                                float dFine = GridSize / 2F;

                                if (m_selectedObject is ImageRect)
                                {
                                    if (((ImageRect)m_selectedObject).ImageFilename != "")
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(dFine, dFine), new SizeF(dFine, dFine));
                                    }
                                    else
                                    {
                                        m_selectedObject.MoveDeltaSize(new SizeF(dFine, 0), new SizeF(dFine, 0));
                                    }
                                }
                                else
                                {
                                    m_selectedObject.MoveDeltaSize(new SizeF(dFine, 0), new SizeF(dFine, 0));
                                }
                            }
                            else if (bControl)
                            {
                                //ultra fine move
                                m_selectedObject.MoveDelta(new SizeF(GridSize / 10, 0));
                            }
                            else
                            {
                                // control nor shift, nudge right...
                                m_selectedObject.MoveDelta(new SizeF(GridSize, 0));
                            }
                            m_bDirty = true;
                            Invalidate();
                        }
                        return true;
                }
            }
            // Everything else, including Alt combinations and any key while disabled, takes the
            // normal path.
            return base.ProcessCmdKey(ref msg, keyData);
        }

		/// <summary>
		/// Builds the menu for the selected object, which must not be null: Delete, then items for
		/// the object's kind, then z-order, copy and paste format, and Properties. A new menu is
		/// built on each right click on an object.
		/// </summary>
		private void BuildContextMenu( ContextMenu cm )
        {
            // non-shape specific or at top
            MenuItem mnuItemGDelete = new MenuItem();
            MenuItem mnuItemGSep1 = new MenuItem();

            mnuItemGDelete.Text = "Delete";
            mnuItemGSep1.Text = "-";

            mnuItemGDelete.Click += new System.EventHandler(mnuItemDelete_Click);

            cm.MenuItems.Add(mnuItemGDelete);
            cm.MenuItems.Add(mnuItemGSep1);

            // barcode specific
            if (m_selectedObject is BarcodeRect)
            {
                MenuItem mnuItemBarCodeOnly = new MenuItem();
                MenuItem mnuItemTextAndBarCode = new MenuItem();
                MenuItem mnuItemTextOnly = new MenuItem();

                mnuItemBarCodeOnly.Text = "Barcode";
                mnuItemTextAndBarCode.Text = "Barcode and &text";
                mnuItemTextOnly.Text = "&Text only";

                // Exactly one display item is checked: text-only wins, then caption shown,
                // otherwise barcode only.
                if (((BarcodeRect)m_selectedObject).ShowTextOnly)
                {
                    mnuItemBarCodeOnly.Checked = false;
                    mnuItemTextAndBarCode.Checked = false;
                    mnuItemTextOnly.Checked = true;
                }
                else
                {
                    if (((BarcodeRect)m_selectedObject).ShowCaption)
                    {
                        mnuItemBarCodeOnly.Checked = false;
                        mnuItemTextAndBarCode.Checked = true;
                        mnuItemTextOnly.Checked = false;
                    }
                    else
                    {
                        mnuItemBarCodeOnly.Checked = true;
                        mnuItemTextAndBarCode.Checked = false;
                        mnuItemTextOnly.Checked = false;
                    }
                }

                mnuItemBarCodeOnly.Click += new System.EventHandler(mnuItemBarCodeOnly_Click);
                mnuItemTextAndBarCode.Click += new System.EventHandler(mnuItemBarCodeAndText_Click);
                mnuItemTextOnly.Click += new System.EventHandler(mnuItemTextOnly_Click);

                cm.MenuItems.Add(mnuItemBarCodeOnly);
                cm.MenuItems.Add(mnuItemTextAndBarCode);
                cm.MenuItems.Add(mnuItemTextOnly);
            }
            else if (m_selectedObject is ImageRect)
            {
                // Images get the crop dialog; barcodes and images never get the mag items.
                MenuItem mnuItemCrop = new MenuItem();

                mnuItemCrop.Text = "C&rop...";

                mnuItemCrop.Click += new System.EventHandler(mnuItemCrop_Click);

                cm.MenuItems.Add(mnuItemCrop);
            }
            else if ((MagEnabled) && ((m_selectedObject is TextRect) || (m_selectedObject is MultiField)))
            {
                // Tracks 1 to 3 are offered for a text or multi-field only while mag encoding is
                // on.
                MenuItem mnuItemMag0 = new MenuItem();
                MenuItem mnuItemMag1 = new MenuItem();
                MenuItem mnuItemMag2 = new MenuItem();
                MenuItem mnuItemMag3 = new MenuItem();

                mnuItemMag0.Text = "No Mag Stripe";
                mnuItemMag1.Text = "Mag Stripe Track &1";
                mnuItemMag2.Text = "Mag Stripe Track &2";
                mnuItemMag3.Text = "Mag Stripe Track &3";

                mnuItemMag0.Click += new System.EventHandler(mnuItemMag0_Click);
                mnuItemMag1.Click += new System.EventHandler(mnuItemMag1_Click);
                mnuItemMag2.Click += new System.EventHandler(mnuItemMag2_Click);
                mnuItemMag3.Click += new System.EventHandler(mnuItemMag3_Click);

                cm.MenuItems.Add(mnuItemMag0);
                cm.MenuItems.Add(mnuItemMag1);
                cm.MenuItems.Add(mnuItemMag2);
                cm.MenuItems.Add(mnuItemMag3);

                // disable in menu if already used

                foreach (IsiObject io in m_isiObjectCollection)
                {
                    // A track already given to any text field, the selected one included, is
                    // greyed out, so each track stays with one field; track numbers above 3 grey
                    // out track 3.
                    if (io is TextRect || io is MultiField)
                    {
                        if (((TextRect)io).MagStripe > 0)
                        {
                            switch (((TextRect)io).MagStripe)
                            {
                                case 1:
                                    mnuItemMag1.Enabled = false;
                                    break;

                                case 2:
                                    mnuItemMag2.Enabled = false;
                                    break;

                                default:
                                    mnuItemMag3.Enabled = false;
                                    break;
                            }
                        }
                    }
                }
            }

            MenuItem mnuItemSep0 = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemMoveTop = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemMoveDown = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemMoveUp = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemMoveBottom = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemSep = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemCopyFormat = new System.Windows.Forms.MenuItem();
            MenuItem mnuItemPasteFormat = new MenuItem();
            MenuItem mnuItemSep2 = new MenuItem();
            MenuItem mnuItemProperties = new MenuItem();

            mnuItemSep0.Text = "-";
            mnuItemMoveTop.Text = "&Move to top";
            mnuItemMoveDown.Text = "Move &down";
            mnuItemMoveUp.Text = "Move &up";
            mnuItemMoveBottom.Text = "Move to &bottom";
            mnuItemSep.Text = "-";

            // Exact type checks, so each listed type uses its own HasSavedFormat and any other
            // type uses IsiObject's.
            bool bHasSavedFormat = false;

            if (m_selectedObject.GetType() == typeof(BarcodeRect))
            {
                bHasSavedFormat = ((BarcodeRect)m_selectedObject).HasSavedFormat;
            }
            else if (m_selectedObject.GetType() == typeof(MultiField))
            {
                bHasSavedFormat = ((MultiField)m_selectedObject).HasSavedFormat;
            }
            else if (m_selectedObject.GetType() == typeof(TextRect))
            {
                bHasSavedFormat = ((TextRect)m_selectedObject).HasSavedFormat;
            }
            else if (m_selectedObject.GetType() == typeof(ImageRect))
            {
                bHasSavedFormat = ((ImageRect)m_selectedObject).HasSavedFormat;
            }
            else if (m_selectedObject.GetType() == typeof(Oval))
            {
                bHasSavedFormat = ((Oval)m_selectedObject).HasSavedFormat;
            }
            else if (m_selectedObject.GetType() == typeof(Rect))
            {
                bHasSavedFormat = ((Rect)m_selectedObject).HasSavedFormat;
            }
            else if (m_selectedObject.GetType() == typeof(Line))
            {
                bHasSavedFormat = ((Line)m_selectedObject).HasSavedFormat;
            }
            else
            {
                bHasSavedFormat = m_selectedObject.HasSavedFormat;
            }

            // Paste format is enabled only when a format has been copied for this kind of object.
            mnuItemPasteFormat.Enabled = bHasSavedFormat;

            // Menu label from the type name less a trailing Rect: BarcodeRect gives Barcode,
            // ImageRect Image, TextRect Text, while plain Rect is only four letters, stays Rect
            // and is shown as Item.
            string sType = m_selectedObject.GetType().Name;

            if ((sType.EndsWith("Rect")) && (sType.Length > 4))
            {
                sType = sType.Substring(0, sType.Length - 4);
            }
            if (sType == "Rect")
            {
                sType = "Item";
            }

            mnuItemCopyFormat.Text = String.Format("&Copy {0} format", sType);
            mnuItemPasteFormat.Text = String.Format("&Paste {0} format", sType);
            mnuItemSep2.Text = "-";
            mnuItemProperties.Text = "P&roperties...";

            mnuItemMoveTop.Click += new System.EventHandler(mnuItemMoveTop_Click);
            mnuItemMoveDown.Click += new System.EventHandler(mnuItemMoveDown_Click);
            mnuItemMoveUp.Click += new System.EventHandler(mnuItemMoveUp_Click);
            mnuItemMoveBottom.Click += new System.EventHandler(mnuItemMoveBottom_Click);
            mnuItemCopyFormat.Click += new System.EventHandler(mnuItemCopyFormat_Click);
            mnuItemPasteFormat.Click += new System.EventHandler(mnuItemPasteFormat_Click);
            mnuItemProperties.Click += new System.EventHandler(mnuItemProperties_Click);

            cm.MenuItems.Add(mnuItemSep0);
            cm.MenuItems.Add(mnuItemMoveTop);
            cm.MenuItems.Add(mnuItemMoveDown);
            cm.MenuItems.Add(mnuItemMoveUp);
            cm.MenuItems.Add(mnuItemMoveBottom);
            cm.MenuItems.Add(mnuItemSep);
            cm.MenuItems.Add(mnuItemCopyFormat);
            cm.MenuItems.Add(mnuItemPasteFormat);
            cm.MenuItems.Add(mnuItemSep2);
            cm.MenuItems.Add(mnuItemProperties);
		}

#endregion

#region Mouse Event Handlers

        /// <summary>
        /// Left press: a handle on the selected object starts a resize, otherwise the object under
        /// the point is selected for moving, or the selection is cleared. Right press: selects
        /// under the point and shows that object's menu, or the card menu over empty space.
        /// </summary>
        private void CardCtl_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (Enabled)
            {
                // Takes focus so ProcessCmdKey receives the arrow and Delete keys.
                this.Focus();

                // Convert mouse position to user coordinates.
                PointF pt = ConvertDeviceToLogical(e.X, e.Y);

                if (e.Button == MouseButtons.Left)
                {
                    // if you've got the selection handles around the selected
                    // shape, and you grab one of those handles, then let go.
                    if (m_selectedObject != null)
                    {
                        // HitTest returns the handle number if it hits.
                        m_nDragHandle = m_selectedObject.HitTest(pt);
                        // Captures the mouse and confines the cursor to the card; m_down and
                        // m_origin are what the resize works from.
                        if (m_nDragHandle != 0)
                        {
                            m_selectionMode = SelectionMode.Size;
                            this.Capture = true;
                            Cursor.Clip = CardScreenBounds();
                            // show the sizing cursor
                            Cursor.Current = m_selectedObject.GetHandleCursor(m_nDragHandle);
                            // remember where you clicked
                            m_down = pt;
                            // remember where it was
                            m_origin = new RectangleF(m_selectedObject.Location, m_selectedObject.Size);
                            // BeginResize before the first handle move lets the object prepare for
                            // the drag.
                            m_selectedObject.BeginResize();
                            Invalidate();
                            return;
                        }
                    }

                    // you're not sizing the shape or line, you might be moving it... find the one thats on top
                    Graphics g = this.CreateGraphics();
                    // ObjectAt gets a pixel-unit Graphics scaled by control width over card width
                    // for its own hit tests.
                    g.PageScale = this.Width / this.CardTemplate.CardSize.Width;
                    g.PageUnit = GraphicsUnit.Pixel;
                    IsiObject currentObject = m_selectedObject;
                    // A miss sets the selection to null, so a click on empty space deselects.
                    m_selectedObject = m_isiObjectCollection.ObjectAt(pt, g);
                    g.Dispose();
                    if (m_selectedObject != null)
                    {
                        m_selectedObject.BeginMove();
                        m_down = pt;
                        // Grab offset: pressing 0.2 right of an object's left edge keeps the
                        // pointer 0.2 inside it throughout the drag.
                        m_downOffset = new PointF(m_down.X - m_selectedObject.Location.X, m_down.Y - m_selectedObject.Location.Y);
                        m_origin = new RectangleF(m_selectedObject.Location, m_selectedObject.Size);
                        this.Capture = true;
                        Cursor.Clip = CardScreenBounds();
                        Invalidate();
                        return;
                    }
                    
                    else
                    {
                        // Repaints only when a selection was dropped, to remove its handles.
                        if (currentObject != m_selectedObject)
                        {
                            Invalidate();
                        }
                    }
                }

                if (e.Button == MouseButtons.Right)
                {
                    // The menu takes the button's release; under Mono the card would keep the capture the press gave it.
                    this.Capture = false;
                    Graphics g = CreateGraphics();
                    g.PageScale = this.Width / this.CardTemplate.CardSize.Width;
                    g.PageUnit = GraphicsUnit.Pixel;
                    m_selectedObject = m_isiObjectCollection.ObjectAt(pt, g);
                    g.Dispose();
                    if (m_selectedObject != null)
                    {
                        // m_origin is reset so Escape after the menu restores this position and
                        // size.
                        m_origin = new RectangleF(m_selectedObject.Location, m_selectedObject.Size);
                        Invalidate();
                        // an object is selected, it has a context menu
                        ContextMenu = new ContextMenu();
                        BuildContextMenu(ContextMenu);
                        ContextMenu.Show(this, new Point(e.X, e.Y));
                    }
                    else
                    {

                        // The previous menu's items are cleared before a new card menu replaces
                        // it.
                        if (ContextMenu != null)
                        {
                            ContextMenu.MenuItems.Clear();
                        }
                        // its a global context menu.
                        ContextMenu = new ContextMenu();
                        MenuItem miRemoveBackgroundImage = new MenuItem();
                        MenuItem miChangeBackgroundColor = new MenuItem();
                        MenuItem miSepCardProperties = new MenuItem();
                        MenuItem miCardProperties = new MenuItem();

                        miRemoveBackgroundImage.Text = "Remove background image";
                        miChangeBackgroundColor.Text = "Change background color...";
                        miSepCardProperties.Text = "-";
                        miCardProperties.Text = "P&roperties...";

                        miRemoveBackgroundImage.Click += new EventHandler(mnuItemDeleteBackground_Click);
                        miChangeBackgroundColor.Click += new EventHandler(mnuItemChangeBackground_Click);
                        miCardProperties.Click += new EventHandler(mnuItemCardProperties_Click);

                        ContextMenu.MenuItems.Add(miRemoveBackgroundImage);
                        ContextMenu.MenuItems.Add(miChangeBackgroundColor);
                        ContextMenu.MenuItems.Add(miSepCardProperties);
                        ContextMenu.MenuItems.Add(miCardProperties);

                        ContextMenu.Show(this, new Point(e.X, e.Y));
                    }
                }
            }
        }


        /// <summary>
        /// Ends any drag: releases capture and the cursor clip, finishes a resize or a move, and
        /// returns to mode None.
        /// </summary>
        private void CardCtl_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            this.Capture = false;
            // An empty rectangle lifts the cursor confinement set at the press.
            Cursor.Clip = new Rectangle(0, 0, 0, 0);
            if (m_selectionMode == SelectionMode.Size)
            {
                if (m_selectedObject != null)
                {
                    m_selectedObject.EndResize();
                    if (m_selectedObject is Line)
                    {
                        // A line left with zero length gets GridSize on both axes; other shapes
                        // get GridSize in each dimension that is zero.
                        if (m_selectedObject.Size.Height == 0)
                        {
                            if (m_selectedObject.Size.Width == 0)
                            {
                                // selected a zero area line to size it, keep nudging for a default size
                                m_selectedObject.Size = new SizeF(GridSize, GridSize);
                            }
                        }
                    }
                    else // not a line
                    {
                        if (m_selectedObject.Size.Height == 0)
                        {
                            // selected a zero area shape to size it, keep nudging for a default size
                            m_selectedObject.Size = new SizeF(m_selectedObject.Size.Width, GridSize);
                        }

                        if (m_selectedObject.Size.Width == 0)
                        {
                            // selected a zero area shape to size it, keep nudging for a default size
                            m_selectedObject.Size = new SizeF(GridSize, m_selectedObject.Size.Height);
                        }
                    }
                    // Resizing an image marks the layout dirty here as well; moves and handle
                    // drags already did so during the drag.
                    if (m_selectedObject is ImageRect)
                    {
                        this.m_bDirty = true;
                    }
                    Invalidate();
                }
            }
            else if (m_selectedObject != null)
            {
                // A press that selected an object ends its move here whether or not it moved.
                m_selectedObject.EndMove();
            }
            m_selectionMode = SelectionMode.None;
        }

        /// <summary>
        /// Without capture it only chooses the cursor; with capture it moves or resizes the
        /// selected object.
        /// </summary>
        private void CardCtl_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (Enabled)
            {
                PointF pt = ConvertDeviceToLogical(e.X, e.Y);
                if (!Capture)
                {
                    // set cursor to give feedback before they click
                    //
                    if (m_selectedObject != null)
                    {
                        // return the handle number if it hits.
                        int nHandle = m_selectedObject.HitTest(pt);
                        // Over a handle the handle's sizing cursor shows, over the body the
                        // four-way move cursor.
                        if (nHandle != 0)
                        {
                            Cursor.Current = m_selectedObject.GetHandleCursor(nHandle);
                        }
                        else
                        {
                            Graphics g = CreateGraphics();
                            g.PageScale = this.Width / this.CardTemplate.CardSize.Width;
                            g.PageUnit = GraphicsUnit.Pixel;

                            if (m_selectedObject.Contains(pt, g))
                            {
                                Cursor.Current = Cursors.SizeAll;
                            }
                            g.Dispose();
                        }
                    }
                }
                else
                {
                    if (m_selectedObject != null)
                    {
                        if ((m_selectedObject is TextRect) || (m_selectedObject is MultiField))
                        {
                            // Fields on a mag track stay where they are when dragged.
                            if (((TextRect)m_selectedObject).MagStripe > 0)
                            {
                                // mag stripe fields are not moved with the mouse
                                return;
                            }
                        }

                        // if holding the mouse button, we're doing something to the selected item
                        switch (m_selectionMode)
                        {
                            case SelectionMode.None:
                                // ControlKey toggles grid snap...
                                Cursor.Current = Cursors.Hand;
                                PointF p = new PointF();
                                // XOR: snapping applies with SnapToGrid on and Control up, or
                                // SnapToGrid off and Control down; only Control alone counts, not
                                // Control with Shift.
                                if (SnapToGrid ^ (ModifierKeys == Keys.Control)
                                    && GridSize > 0)
                                {
                                    //general code for sizing and moving

                                    p = new PointF(pt.X - m_downOffset.X, pt.Y - m_downOffset.Y);
                                    // Snaps the new top-left and keeps it inside the card.
                                    p = GridSnap(p, m_selectedObject.Size, true);
                                }
                                else
                                {
                                    p = new PointF(pt.X - m_downOffset.X, pt.Y - m_downOffset.Y);
                                }

                                // Ignores jitter within 0.025 of the press point. Once past it,
                                // m_down.X becomes float.MinValue, so the distance stays huge and
                                // every later move updates the object, even back near the start.
                                if (Math.Abs(m_down.X - pt.X) > 0.025 || Math.Abs(m_down.Y - pt.Y) > 0.025)
                                {
                                    m_down.X = float.MinValue;
                                    m_selectedObject.Location = p;
                                    m_bDirty = true;
                                }
                                Invalidate();
                                break;
                            // using the selection handles to change
                            case SelectionMode.Size:

                                // ControlKey toggles grid snap...
                                PointF p3;
                                // Resize points snap without the card bound, and with the object's
                                // size only entering the lower-edge check.
                                if (SnapToGrid ^ (ModifierKeys == Keys.Control)
                                    && GridSize > 0)
                                {
                                    p3 = GridSnap(pt, m_selectedObject.Size, false);
                                }
                                else
                                {
                                    p3 = pt;
                                }

                                // MoveHandle gets the rectangle from the press with the pointer
                                // position, so each step is worked from m_origin rather than from
                                // the previous step.
                                m_selectedObject.MoveHandle(m_nDragHandle, m_origin, p3);
                                m_bDirty = true;

                                Invalidate();
                                break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Escape puts the selected object back where and how big it was at the last press on it,
        /// then deselects it.
        /// </summary>
        private void CardCtl_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Escape)
            {
                if (m_selectedObject != null)
                {
                    // restore the object to how it looked at the start
                    m_selectedObject.Location = m_origin.Location;
                    m_selectedObject.Size = m_origin.Size;
                    // de select
                    m_selectedObject = null;
                    Invalidate();
                }
            }
        }

        /// <summary>
        /// if you don't want to resize, pass a SizeF of 0,0, if you just want to snap based on size, pass false
        /// </summary>
        /// <param name="pIn"></param>
        /// <param name="sChange"></param>
        /// <returns></returns>

        private PointF GridSnap(PointF pIn, SizeF sChange, bool keepInsideCard)
        {
            PointF p = new PointF(0, 0);

            // Rounds to the nearest grid step: with GridSize 0.125, 0.30 / 0.125 = 2.4 rounds to
            // 2, giving 0.25. Math.Round sends halves to the even neighbour, so 0.1875 (1.5 steps)
            // gives 0.25 and 0.3125 (2.5 steps) also gives 0.25.
            p.X = (int)Math.Round(pIn.X / GridSize) * GridSize;
            p.Y = (int)Math.Round(pIn.Y / GridSize) * GridSize;

            //furthest right
            if ((m_cardLayout == CardLayout.Landscape) & (keepInsideCard))
            {
                // A point on or past the card's right or bottom edge steps back one grid: on a
                // 3.370-wide card, x 3.375 becomes 3.25. Portrait compares against swapped sides.
                if (p.X >= m_cardTemplate.m_cardSize.Width)
                {
                    p.X -= GridSize;
                }

                if (p.Y >= m_cardTemplate.m_cardSize.Height)
                {
                    p.Y -= GridSize;
                }
            }
            else if (keepInsideCard)
            {
                //furthest right
                if (p.X >= m_cardTemplate.m_cardSize.Height)
                {
                    p.X -= GridSize;
                }

                if (p.Y >= m_cardTemplate.m_cardSize.Width)
                {
                    p.Y -= GridSize;
                }
            }

            // A point whose far end would be at or left of 0 steps forward one grid; with a zero
            // size, x 0 becomes 0.125, so a snapped point never sits on the left or top edge.
            if (p.X + Math.Abs(sChange.Width) <= 0)
            {
                p.X += GridSize;
            }

            if (p.Y + Math.Abs(sChange.Height) <= 0)
            {
                p.Y += GridSize;
            }

            return p;
        }

        /// <summary>
        /// Double click opens the selected object's property form, or asks the host for card
        /// properties over empty space.
        /// </summary>
        private void CardCtl_DoubleClick(object sender, System.EventArgs e)
        {
            if (Enabled)
            {
                // Release the cursor clip, if any, to prevent possible double move
                Cursor.Clip = new Rectangle(0, 0, 0, 0);

                if (m_selectedObject != null)
                {
                    m_selectedObject.ShowPropertyForm();
                    // Raised whether or not anything changed in the form.
                    OnIsiObjChanged(new IDCardEventArgs(m_selectedObject));
                    m_bDirty = true;
                    Invalidate();
                    return;
                }
                else // no shape selected, show the card properties form
                {
                    OnTemplateProperties(new EventArgs());
                }
            }
        }

#endregion

#region Menu Item Click Handlers

        /// <summary>
        /// Clearing the name also frees the image through the CardBackground setter.
        /// </summary>
        public void mnuItemDeleteBackground_Click(object sender, System.EventArgs e)
        {
            CardBackground = "";
            m_bDirty = true;
            Invalidate();
        }

        public void mnuItemChangeBackground_Click(object sender, System.EventArgs e)
        {
            ColorDialog dlg = new ColorDialog();
            dlg.Color = BackGroundColor;
            // Custom colours are shared with the objects' colour dialogs through
            // IsiObject.CustomColors.
            dlg.CustomColors = IsiObject.CustomColors;
            if (dlg.ShowDialog() != DialogResult.Cancel)
            {
                // A chosen colour also removes the background image so the colour shows.
                CardBackground = "";
                BackGroundColor = dlg.Color;
                IsiObject.CustomColors = dlg.CustomColors;
            }
            dlg.Dispose();
            m_bDirty = true;
            Invalidate();
        }

		/// <summary>
        /// Deletes the currently selected shape...
        /// </summary>
        public void mnuItemDelete_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                m_isiObjectCollection.RemoveObject(m_selectedObject);
                m_selectedObject = null;
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// shape move to top click
        /// </summary>
        public void mnuItemMoveTop_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                m_isiObjectCollection.MoveObjectToTop(m_selectedObject);
                // Z-order changes drop the selection, so the handles disappear after each move.
                m_selectedObject = null;
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// shape move to bottom click
        /// </summary>
        public void mnuItemMoveBottom_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                m_isiObjectCollection.MoveObjectToBottom(m_selectedObject);
                m_selectedObject = null;
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// shape move down click
        /// </summary>
        public void mnuItemMoveDown_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                m_isiObjectCollection.MoveObjectDown(m_selectedObject);
                m_selectedObject = null;
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// shape move up click
        /// </summary>
        public void mnuItemMoveUp_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                m_isiObjectCollection.MoveObjectUp(m_selectedObject);
                m_selectedObject = null;
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// shape copy format click
        /// </summary>
        public void mnuItemCopyFormat_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                // Exact type checks call the listed type's own SaveFormat; any other type goes
                // through IsiObject's.
                if (m_selectedObject.GetType() == typeof(BarcodeRect))
                {
                    ((BarcodeRect)m_selectedObject).SaveFormat();
                    return;
                }
                else if (m_selectedObject.GetType() == typeof(MultiField))
                {
                    ((MultiField)m_selectedObject).SaveFormat();
                    return;
                }
                else if (m_selectedObject.GetType() == typeof(TextRect))
                {
                    ((TextRect)m_selectedObject).SaveFormat();
                    return;
                }
                else if (m_selectedObject.GetType() == typeof(ImageRect))
                {
                    ((ImageRect)m_selectedObject).SaveFormat();
                    return;
                }
                else if (m_selectedObject.GetType() == typeof(Oval))
                {
                    ((Oval)m_selectedObject).SaveFormat();
                    return;
                }
                else if (m_selectedObject.GetType() == typeof(Rect))
                {
                    ((Rect)m_selectedObject).SaveFormat();
                    return;
                }
                else if (m_selectedObject.GetType() == typeof(Line))
                {
                    ((Line)m_selectedObject).SaveFormat();
                    return;
                }
                else
                {
                    m_selectedObject.SaveFormat();
                }
            }
        }

		/// <summary>
        /// shape paste format click
        /// </summary>
        public void mnuItemPasteFormat_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                // Same dispatch as the copy handler, then the result is marked dirty and
                // repainted.
                if (m_selectedObject.GetType() == typeof(BarcodeRect))
                {
                    ((BarcodeRect)m_selectedObject).ApplySavedFormat();
                }
                else if (m_selectedObject.GetType() == typeof(MultiField))
                {
                    ((MultiField)m_selectedObject).ApplySavedFormat();
                }
                else if (m_selectedObject.GetType() == typeof(TextRect))
                {
                    ((TextRect)m_selectedObject).ApplySavedFormat();
                }
                else if (m_selectedObject.GetType() == typeof(ImageRect))
                {
                    ((ImageRect)m_selectedObject).ApplySavedFormat();
                }
                else if (m_selectedObject.GetType() == typeof(Oval))
                {
                    ((Oval)m_selectedObject).ApplySavedFormat();
                }
                else if (m_selectedObject.GetType() == typeof(Rect))
                {
                    ((Rect)m_selectedObject).ApplySavedFormat();
                }
                else if (m_selectedObject.GetType() == typeof(Line))
                {
                    ((Line)m_selectedObject).ApplySavedFormat();
                }
                else
                {
                    m_selectedObject.ApplySavedFormat();
                }
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// shape properties click
        /// </summary>
        public void mnuItemProperties_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                string oldText = "";
                // Text before the form opens, compared afterwards to decide whether to raise
                // IsiObjChanged.
                if (m_selectedObject is TextRect)
                {
                    oldText = ((TextRect)m_selectedObject).Text;
                }
                m_selectedObject.ShowPropertyForm();

                if ((m_selectedObject is TextRect) && (oldText != ((TextRect)m_selectedObject).Text))
                {
                    OnIsiObjChanged(new IDCardEventArgs(m_selectedObject));
                }
                m_bDirty = true;
                Invalidate();
            }
        }

		/// <summary>
        /// card properties click
        /// </summary>
        public void mnuItemCardProperties_Click(object sender, System.EventArgs e)
        {
            OnTemplateProperties(new EventArgs());
        }

        public void mnuItemBorder_Click(object sender, System.EventArgs e)
        {
            if ((m_selectedObject != null) && (m_selectedObject is ImageRect))
            {
                ((ImageRect)m_selectedObject).ShowBorder = !((ImageRect)m_selectedObject).ShowBorder;
                m_bDirty = true;
                Invalidate();
            }
        }

        /// <summary>
        /// Crop with distortion allowed, so the crop keeps whatever aspect the user draws.
        /// </summary>
        public void mnuItemCrop_Click(object sender, System.EventArgs e)
        {
            if ((m_selectedObject != null) && (m_selectedObject is ImageRect))
            {
                ShowCropImageForm((ImageRect)m_selectedObject, true);
            }
        }

        /// <summary>
        /// Track 0 takes the field off the stripe. The cast needs a text or multi-field, the only
        /// kind this menu item is built for.
        /// </summary>
        public void mnuItemMag0_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                ((TextRect)m_selectedObject).MagStripe = 0;
                m_bDirty = true;
                Invalidate();
            }
        }

        public void mnuItemMag1_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                ((TextRect)m_selectedObject).MagStripe = 1;
                m_bDirty = true;
                Invalidate();
            }
        }

        public void mnuItemMag2_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                ((TextRect)m_selectedObject).MagStripe = 2;
                m_bDirty = true;
                Invalidate();
            }
        }

        public void mnuItemMag3_Click(object sender, System.EventArgs e)
        {
            if (m_selectedObject != null)
            {
                ((TextRect)m_selectedObject).MagStripe = 3;
                m_bDirty = true;
                Invalidate();
            }
        }

        /// <summary>
        /// The three barcode display items set ShowCaption and ShowTextOnly as a pair, matching the
        /// check marks the menu derives from them.
        /// </summary>
        public void mnuItemBarCodeOnly_Click(object sender, System.EventArgs e)
        {
            if ((m_selectedObject != null) && (m_selectedObject is BarcodeRect))
            {
                ((BarcodeRect)m_selectedObject).ShowCaption = false;
                ((BarcodeRect)m_selectedObject).ShowTextOnly = false;
                m_bDirty = true;
                Invalidate();
            }
        }

        public void mnuItemBarCodeAndText_Click(object sender, System.EventArgs e)
        {
            if ((m_selectedObject != null) && (m_selectedObject is BarcodeRect))
            {
                ((BarcodeRect)m_selectedObject).ShowCaption = true;
                ((BarcodeRect)m_selectedObject).ShowTextOnly = false;
                m_bDirty = true;
                Invalidate();
            }
        }

        public void mnuItemTextOnly_Click(object sender, System.EventArgs e)
        {
            if ((m_selectedObject != null) && (m_selectedObject is BarcodeRect))
            {
                ((BarcodeRect)m_selectedObject).ShowCaption = false;
                ((BarcodeRect)m_selectedObject).ShowTextOnly = true;
                m_bDirty = true;
                Invalidate();
            }
        }



#endregion

        /// <summary>
        /// Copies the template margins into the page settings in hundredths of an inch and sets the
        /// orientation; a 1.315 inch margin becomes 131. Landscape puts the template's left and
        /// right on the page's top and bottom, and its top and bottom on the page's left and right.
        /// </summary>
        public void SetPrinterMargins()
        {
            // With no printer installed there are no usable page settings, so nothing is changed.
            if (PrinterSettings.InstalledPrinters.Count == 0)
            {
                return;
            }

            PageSettings ps = CardPageSettings;

            if (m_cardLayout == CardLayout.Landscape)
            {
                ps.Margins.Top = (int)(m_cardTemplate.m_marginLeft * 100f);
                ps.Margins.Bottom = (int)(m_cardTemplate.m_marginRight * 100f);
                ps.Margins.Left = (int)(m_cardTemplate.m_marginTop * 100f);
                ps.Margins.Right = (int)(m_cardTemplate.m_marginBottom * 100f);
                ps.Landscape = true;
            }
            else
            {
                ps.Margins.Left = (int)(m_cardTemplate.m_marginLeft * 100f);
                ps.Margins.Right = (int)(m_cardTemplate.m_marginRight * 100f);
                ps.Margins.Top = (int)(m_cardTemplate.m_marginTop * 100f);
                ps.Margins.Bottom = (int)(m_cardTemplate.m_marginBottom * 100f);
                ps.Landscape = false;
            }

            // Written back through the setter, which remembers the printer name and marks the
            // layout dirty.
            CardPageSettings = ps;
        }

#region Add Objects

        /// <summary>
        /// dumb add object signature 
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
		public Line AddObject(Point p1, Point p2, Color color, int lineWidth)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[2]{
				ConvertDeviceToLogical(p1.X, p1.Y),
				ConvertDeviceToLogical(p2.X, p2.Y)};

            // Each AddObject converts pixel input to card units, snaps the top-left when
            // SnapToGrid is on, adds the object, takes focus, selects it and marks the layout
            // dirty. Here both ends snap with a zero size, so only the card bounds limit them.
            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
                pt[1] = GridSnap(pt[1], new SizeF(0, 0), true);
            }
            Line l = new Line(pt[0], pt[1], color, lineWidth);
            // add the object to the collection
            m_isiObjectCollection.Add(l);
            this.Focus();
            //select it
            m_selectedObject = l;
            Invalidate();
            Dirty = true;
            return l;
        }

		/// <summary>
        /// dumb add object overload
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        public Line AddObject(Point p1, SizeF p2, Color color, int lineWidth)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                // Passing the line's size means only a start that would leave the whole line left
                // of or above the card steps in by a grid.
                pt[0] = GridSnap(pt[0], p2, true);
            }
            // The size is taken as given in card units; only the start point comes from pixels.
            Line l = new Line(pt[0], p2, color, lineWidth);
            // add the object to the collection
            m_isiObjectCollection.Add(l);
            this.Focus();
            //select it
            m_selectedObject = l;
            Invalidate();
            Dirty = true;
            return l;
        }

        /// <summary>
        /// Both corners convert, but only the top-left snaps; the size is their unsnapped
        /// difference, so snapping moves the box without resizing it.
        /// </summary>
        public Rect AddObject(Rectangle rect, Color color, int lineWidth)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = ConvertDeviceToLogical(rect);

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            Rect r = new Rect(new RectangleF(pt[0], new SizeF(pt[1].X - pt[0].X, pt[1].Y - pt[0].Y)), color, lineWidth);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

        /// <summary>
        /// Place from the pixel point p1, size taken from rect as card units.
        /// </summary>
        public Rect AddObject(Point p1, RectangleF rect, Color color, int lineWidth)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            Rect r = new Rect(new RectangleF(pt[0], rect.Size), color, lineWidth);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

        /// <summary>
        /// dumb add object method to add a name as a string
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="text"></param>
        public TextRect AddObject(Rectangle rect, string text, Font font, bool showBorder)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = ConvertDeviceToLogical(rect);

            // Same steps as the rectangle overload, creating a text box with the given font and
            // border setting.
            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            TextRect TR = new TextRect(new RectangleF(pt[0], new SizeF(pt[1].X - pt[0].X, pt[1].Y - pt[0].Y)), text, font, showBorder);
            // add the object to the collection
            m_isiObjectCollection.Add(TR);
            this.Focus();
            //select it
            m_selectedObject = TR;
            Invalidate();
            Dirty = true;
            return TR;
        }

        /// <summary>
        /// dumb add object method to add a name as a string
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="text"></param>
        public TextRect AddObject(Point p1, RectangleF rect, string text, Font font, bool showBorder)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            TextRect TR = new TextRect(new RectangleF(pt[0], rect.Size), text, font, showBorder);
            // add the object to the collection
            m_isiObjectCollection.Add(TR);
            this.Focus();
            //select it
            m_selectedObject = TR;
            Invalidate();
            Dirty = true;
            return TR;
        }

        /// <summary>
        /// Multi-field text in a dragged rectangle; newText goes straight to the MultiField
        /// constructor.
        /// </summary>
        public MultiField AddObject(Rectangle rect, Font font, string newText)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = ConvertDeviceToLogical(rect);

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            MultiField MF = new MultiField(new RectangleF(pt[0], new SizeF(pt[1].X - pt[0].X, pt[1].Y - pt[0].Y)), font, newText);
            // add the object to the collection
            m_isiObjectCollection.Add(MF);
            this.Focus();
            //select it
            m_selectedObject = MF;
            Invalidate();
            Dirty = true;
            return MF;
        }

        public MultiField AddObject(Point p1, RectangleF rect, Font font, string newText)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            MultiField MF = new MultiField(new RectangleF(pt[0], rect.Size), font, newText);
            // add the object to the collection
            m_isiObjectCollection.Add(MF);
            this.Focus();
            //select it
            m_selectedObject = MF;
            Invalidate();
            Dirty = true;
            return MF;
        }

        /// <summary>
        /// Two fields joined with sep1, built by the MultiField constructor.
        /// </summary>
        public MultiField AddObject(Rectangle rect, Font font, string field1, string sep1, string field2)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = ConvertDeviceToLogical(rect);

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            MultiField MF = new MultiField(new RectangleF(pt[0], new SizeF(pt[1].X - pt[0].X, pt[1].Y - pt[0].Y)), font, field1, sep1, field2);
            // add the object to the collection
            m_isiObjectCollection.Add(MF);
            this.Focus();
            //select it
            m_selectedObject = MF;
            Invalidate();
            Dirty = true;
            return MF;
        }

        public MultiField AddObject(Point p1, RectangleF rect, Font font, string field1, string sep1, string field2)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            MultiField MF = new MultiField(new RectangleF(pt[0], rect.Size), font, field1, sep1, field2);
            // add the object to the collection
            m_isiObjectCollection.Add(MF);
            this.Focus();
            //select it
            m_selectedObject = MF;
            Invalidate();
            Dirty = true;
            return MF;
        }

        /// <summary>
        /// Three fields with two separators, placed at p1 and sized from rect.
        /// </summary>
        public MultiField AddObject(Point p1, RectangleF rect, Font font, string field1, string sep1, string field2, string sep2, string field3)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            MultiField MF = new MultiField(new RectangleF(pt[0], rect.Size), font, field1, sep1, field2, sep2, field3);
            // add the object to the collection
            m_isiObjectCollection.Add(MF);
            this.Focus();
            //select it
            m_selectedObject = MF;
            Invalidate();
            Dirty = true;
            return MF;
        }

        /// <summary>
        /// dumb add object method to add bar code
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="text"></param>
        public BarcodeRect AddObject(Rectangle rect, string text)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = ConvertDeviceToLogical(rect);

            // Barcode whose text is passed to BarcodeRect as given.
            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            BarcodeRect r = new BarcodeRect(new RectangleF(pt[0], new SizeF(pt[1].X - pt[0].X, pt[1].Y - pt[0].Y)), text);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

        /// <summary>
        /// dumb add object method to add bar code
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="text"></param>
        public BarcodeRect AddObject(Point p1, RectangleF rect, string text)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            BarcodeRect r = new BarcodeRect(new RectangleF(pt[0], rect.Size), text);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

        /// <summary>
        /// Image object built from the file name and border setting in a dragged rectangle.
        /// </summary>
        public ImageRect AddObject(Rectangle rect, string imageFile, bool showBorder)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = ConvertDeviceToLogical(rect);

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            ImageRect r = new ImageRect(new RectangleF(pt[0], new SizeF(pt[1].X - pt[0].X, pt[1].Y - pt[0].Y)), imageFile, showBorder);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

        public ImageRect AddObject(Point p1, RectangleF rect, string imageFile, bool showBorder)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            ImageRect r = new ImageRect(new RectangleF(pt[0], rect.Size), imageFile, showBorder);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

        /// <summary>
        /// Oval, filled or outlined, placed at p1 and sized from rect.
        /// </summary>
        public Oval AddObject(Point p1, RectangleF rect, Color color, int lineWidth, bool filled)
        {
            // Convert mouse position to user coordinates
            PointF[] pt = new PointF[1] { ConvertDeviceToLogical(p1.X, p1.Y) };

            if (SnapToGrid)
            {
                pt[0] = GridSnap(pt[0], new SizeF(0, 0), true);
            }
            Oval r = new Oval(new RectangleF(pt[0], rect.Size), color, lineWidth, filled);
            // add the object to the collection
            m_isiObjectCollection.Add(r);
            this.Focus();
            //select it
            m_selectedObject = r;
            Invalidate();
            Dirty = true;
            return r;
        }

#endregion

#region Hit Test & Serialization

        /// <summary>
        /// Public function to say whether the point is in our drawing area.
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        public bool HitTest(Point p)
        {
            // check whether it falls inside control
            if (RectangleToClient(CardScreenBounds()).Contains(p))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Writes the layout to a temporary file beside filename, rotates backups and moves the
        /// temporary file into place, so a failed write leaves the existing file. The order written
        /// is version, objects, background name, orientation, card type name, transparency,
        /// template, colour as ARGB and slot flag; DeserializeCards reads the same order.
        /// </summary>
        public void SerializeCards(string filename)
        {
            Trace.WriteLineIf(TraceVerbose, string.Format("SerializeCards {0}", filename), "WeldeVik");
            Stream st = null;
            string Tmp;

            try
            {
                // Failure to create the temporary file reaches the caller as an
                // ApplicationException.
                Tmp = GetTempFilename(filename);
                st = File.Open(Tmp, FileMode.Create, FileAccess.Write, FileShare.None);
            }
            catch (UnauthorizedAccessException flUnAccess)
            {
                throw new ApplicationException("Unable to create a temp layout file.", flUnAccess);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("An unexpected exception occurred creating the temp file",ex);
            }
            try
            {
                IFormatter formatter;
                // A name ending in .soap is written as SOAP, anything else as binary.
                if (filename.EndsWith(".soap"))
                {
                    formatter = new SoapFormatter();
                }
                else
                {
                    formatter = new BinaryFormatter();
                }
                
                formatter.Serialize(st, SerializeVersion);
                formatter.Serialize(st, m_isiObjectCollection);
                formatter.Serialize(st, m_cardBackgroundFile);
                formatter.Serialize(st, m_cardLayout);
                formatter.Serialize(st, m_cardType.ToString());
                formatter.Serialize(st, m_backgroundTransparency);
                formatter.Serialize(st, m_cardTemplate);
                formatter.Serialize(st, BackGroundColor.ToArgb());
                formatter.Serialize(st, m_ShowSlot);

                // Closed before the copies and move below, which need the file released.
                st.Close();
                st.Dispose();
                st = null;

                // Backups shift down: name.bkup2 to name.bkup3 first, then the current file to
                // name.bkup2, each overwriting its target, so saving a.card keeps the two previous
                // saves.
                SoftCopyBackup(filename + ".bkup2", filename + ".bkup3");

                SoftCopyBackup(filename, filename + ".bkup2");

                // Deleted first because File.Move won't replace an existing file.
                if (File.Exists(filename))
                {
                    File.Delete(filename);
                }
                File.Move(Tmp, filename);
                // Only a complete save clears Dirty.
                Dirty = false;
                return;
            }
            catch (UnauthorizedAccessException flUnAccess)
            {
                throw new ApplicationException("Unable to create a temp layout file.", flUnAccess);
            }
            catch (Exception ex)
            {
                // Other failures are shown to the user and swallowed, and Dirty stays set.
                HandleException(ex, "IDCardCtl.SerializeCards()");
                return;
            }
            finally
            {
                if (st != null)
                {
                    st.Close();
                    st.Dispose();
                }
                // Runs on every exit; after a successful move the temporary file no longer exists,
                // so this only removes leftovers of a failed save.
                if (File.Exists(Tmp))
                {
                    File.Delete(Tmp);
                }
                Trace.WriteLineIf(TraceVerbose, "Exit SerializeCards", "WeldeVik");
            }
        }

        /// <summary>
        /// Version 4 adds the slot flag; the reader handles version 1 and versions under 3
        /// specially.
        /// </summary>
        const int SerializeVersion = 4;

        /// <summary>
        /// Reads a layout in SerializeCards' order and returns true, or logs and rethrows; it never
        /// returns false. It replaces the objects, background, orientation, type, template and
        /// colour, clears the selection and leaves Dirty false.
        /// </summary>
        public bool DeserializeCards(string filename)
        {
            Trace.WriteLineIf(TraceVerbose, string.Format("DeserializeCards {0}", filename), "WeldeVik");
            try
            {
                using (Stream st = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    IFormatter formatter;
                    if (filename.EndsWith(".soap"))
                    {
                        // This reader splits the stream at each SOAP envelope so the values come
                        // back one at a time.
                        formatter = new SoapSequenceFormatter();
                    }
                    else
                    {
                        formatter = new BinaryFormatter();
                    }
                    int version = (int)(formatter.Deserialize(st));

                    m_isiObjectCollection = (IsiObjectCollection)(formatter.Deserialize(st));
                    // Through the property, so the background image is decoded from DataDirectory.
                    CardBackground = (string)(formatter.Deserialize(st));
                    m_cardLayout = (CardLayout)(formatter.Deserialize(st));
                    // Version 1 stored the enum value itself; later versions store its name.
                    if (version == 1)
                    {
                        m_cardType = (CardType)(formatter.Deserialize(st));
                    }
                    else
                    {
                        string sCardType = (string)formatter.Deserialize(st); // try to catch odd CardType errors with more info
                        // An unknown name stops the load with the name in the exception message.
                        if (Enum.IsDefined(CardType.GetType(), sCardType))
                        {
                            m_cardType = (CardType)Enum.Parse(CardType.GetType(), sCardType,true);
                        }
                        else
                        {
                            throw new Exception("Unparseable card type: " + sCardType);
                        }
                    }
                    // Through the property, which marks Dirty; the flag is cleared at the end.
                    BackGroundTransparency = (float)(formatter.Deserialize(st));
                    // The stored template replaces the table's entry for the type, keeping any
                    // margins saved with the file.
                    m_cardTemplate = (CardTemplate)(formatter.Deserialize(st));

                    BackGroundColor = Color.FromArgb((int)formatter.Deserialize(st));

                    // Files older than version 4 have no slot flag and open with it off.
                    if (version >= 4)
                    {
                        m_ShowSlot = (bool)(formatter.Deserialize(st));
                    }
                    else
                    {
                        m_ShowSlot = false;
                    }

                    // The description comes from the card type, not from the file.
                    m_cardTemplate.m_description = CardTypeUtilities.GetCardNameFromType(CardType);

                    m_selectedObject = null;

                    // older files could hold items without a size, remove them:
                    if (version < 3)
                    {
                        // Pre-3 files may hold zero-size items: shapes with zero width or height,
                        // and lines with both zero, are removed. The scan restarts after each
                        // removal because changing a collection ends the foreach over it.
                        bool restart = true;
                        while (restart)
                        {
                            restart = false;
                            foreach (IsiObject o in m_isiObjectCollection)
                            {
                                if ((o != null) && (!(o is Line)) && ((o.Size.Width == 0) || (o.Size.Height == 0)))
                                {
                                    // remove items with no size except for lines
                                    m_isiObjectCollection.RemoveObject(o);
                                    restart = true;
                                    break; // out of this foreach loop
                                }
                                else if ((o != null) && (o is Line))
                                {
                                    if (o.Size.Width == 0 && o.Size.Height == 0)
                                    {
                                        //remove Lines with no size
                                        m_isiObjectCollection.RemoveObject(o);
                                        restart = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }


                    Invalidate();
                    Dirty = false;
                }
                return true;
            }
            catch (UnauthorizedAccessException flUnAccess)
            {
                Trace.TraceError("Could not open card file: " + flUnAccess.Message);
                // A bare throw keeps the original stack trace.
                throw;
            }
            catch (Exception ex)
            {
                Trace.TraceError("Could not open card file: " + ex.Message);
                throw;
            }
            finally
            {
                Trace.WriteLineIf(TraceVerbose, "Exit DeserializeCards", "WeldeVik");
            }
        }

        /// <summary>
        /// Shows the message plus each inner exception's source and message in a box, then logs the
        /// same text with the outer stack trace added.
        /// </summary>
        public static void HandleException(Exception ex, string title)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(ex.Message);

            if (ex.InnerException != null)
            {
                Exception inner = ex;
                while (inner.InnerException != null)
                {
                    inner = inner.InnerException;
                    sb.Append("\r\n");
                    sb.Append(inner.Source);
                    sb.Append(" -> ");
                    sb.Append(inner.Message);
                }
            }
            MessageBox.Show(sb.ToString(), title);
            sb.Append("\r\n");
            sb.Append("\r\n");
            sb.Append(ex.StackTrace);

            Trace.TraceError("Error In {0}: \r\n{1}", title, sb.ToString());
            sb = null;
        }

        /// <summary>
        /// Copies baseFilename over backupFilename when it exists; access denial is logged, any
        /// other IO error reaches the caller.
        /// </summary>
        public static void SoftCopyBackup(string baseFilename, string backupFilename)
        {
            try
            {
                if (File.Exists(baseFilename))
                {
                    File.Copy(baseFilename, backupFilename, true);
                }
            }
            catch (UnauthorizedAccessException flUnAccess)
            {
                Trace.TraceError("Could not make soft backup copy of base ({0})to outfile({1}): {2}", baseFilename, backupFilename, flUnAccess.Message);
            }
        }

        /// <summary>
        /// Get a temporary file to use for sucking up data.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public static string GetTempFilename(string filename)
        {
            // Tries name.tmp, then name.tmp.1, name.tmp.2 and so on. An existing candidate is
            // deleted; when deletion fails the name stays taken and the next number is tried, so
            // the first name that is or becomes free is returned.
            string temporaryFilename;
            int count = 0;

            do
            {
                if (count == 0)
                {
                    temporaryFilename = string.Format("{0}.tmp", filename);
                }
                else
                {
                    temporaryFilename = string.Format("{0}.tmp.{1}", filename, count);
                }
                
                if (File.Exists(temporaryFilename))
                {
                    try
                    {
                        File.Delete(temporaryFilename);
                    }
                    catch (Exception e)
                    {
                        Trace.TraceError("failure to delete the file {0}, {1}", temporaryFilename, e.Message);
                    }
                    count++; //file.tmp, then file.tmp.1, and so on.
                }
            }
            while (File.Exists(temporaryFilename));
            return temporaryFilename;
        }
#endregion

        /// <summary>
        /// Changes a field text
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="text"></param>
        public void SetFieldText(string fieldName, string newText)
        {
            // Sets the text of each plain text object bound to that name, and hands every
            // multi-field the pair so it can set the field if it holds it.
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if ((io != null) && (io is TextRect) && (io.FieldName == fieldName))
                {
                    ((TextRect)io).Text = newText;
                    Invalidate();
                }
                if ((io != null) && (io is MultiField))
                {
                    ((MultiField)io).SetFieldText(fieldName, newText);
                }
            }
        }

        /// <summary>
        /// Changes the visibility of the specified field
        /// </summary>
        /// <param name="rect"></param>
        /// <param name="text"></param>

        public void SetVisible(string fieldName, bool visible)
        {
            // Changes only objects whose visibility differs, repainting for each change.
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if ((io != null) && (io.FieldName == fieldName) && (io.Visible != visible))
                {
                    io.Visible = visible;
                    Invalidate();
                }
            }
        }

        /// <summary>
        /// Removes every object bound to fieldName; a multi-field that contains the field is
        /// removed whole.
        /// </summary>
        public void DeleteField(string fieldName)
        {
            //restart the scan after every removal, since removing
            //changes the collection being enumerated
            bool restart = true;
            while (restart)
            {
                restart = false;
                foreach (IsiObject io in m_isiObjectCollection)
                {
                    if ((io != null) && (!(io is MultiField)) && (io.FieldName == fieldName))
                    {
                        // remove the selected object
                        m_isiObjectCollection.RemoveObject(io);
                        m_selectedObject = null;
                        Invalidate();
                        restart = true;
                        break;
                    }
                    if ((io != null) && (io is MultiField))
                    {
                        if (((MultiField)io).HasField(fieldName))
                        {
                            // remove a mulit-field, because that's the easiest way to remove
                            // a field from the multifield
                            m_isiObjectCollection.RemoveObject(io);
                            m_selectedObject = null;
                            Invalidate();
                            restart = true;
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Opens the crop dialog for an image. It first drops a crop with none of its four corners
        /// inside the image, falls back to the last crop saved for images of that pixel size, and,
        /// without distortion, reshapes the crop to the dialog's default aspect. OK saves the crop
        /// for that size and raises IsiObjChanged; Cancel disposes the ImageRect's image.
        /// </summary>
        public void ShowCropImageForm(ImageRect image, bool AllowDistortion)
        {
            Invalidate();
            // An ImageRect with no loaded image has nothing to crop.
            if (image.image == null)
            {
                MessageBox.Show("There is no image to crop.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            using (CropImage cropForm = new CropImage())
            {
                if (!image.CropRect.IsEmpty)
                {
                    // forget a crop rectangle that lies completely outside the image
                    Rectangle imageBounds = new Rectangle(new Point(0, 0), image.image.Size);
                    if (!imageBounds.Contains(new Point((int)image.CropRect.Left, (int)image.CropRect.Top))
                        && !imageBounds.Contains(new Point((int)image.CropRect.Left, (int)image.CropRect.Bottom))
                        && !imageBounds.Contains(new Point((int)image.CropRect.Right, (int)image.CropRect.Bottom))
                        && !imageBounds.Contains(new Point((int)image.CropRect.Right, (int)image.CropRect.Top)))
                    {
                        image.CropRect = RectangleF.Empty;
                    }
                }

                // _defaultCrop is static and keyed by pixel size, so a crop made on one card is
                // offered for any image of the same size on any CardCtl.
                if (image.CropRect.IsEmpty && _defaultCrop.ContainsKey(image.image.Size))
                {
                    image.CropRect = _defaultCrop[image.image.Size];
                }

                cropForm.isiImageRect = image;
                cropForm.PageScale = 1;
                cropForm.AllowDistortion = AllowDistortion;
                cropForm.StartPosition = FormStartPosition.CenterParent;

                if (!image.CropRect.IsEmpty && !AllowDistortion)
                {
                    // fit the crop rectangle to the aspect ratio of the default rectangle
                    RectangleF defaultRect = cropForm.GetDefaultRect();
                    // Reshapes only when the aspects differ by more than 0.01. A 100 by 100 crop
                    // against a 2 by 3 default, taller than wide, keeps its height, takes width
                    // 100 x 2 / 3 = 66.7 and moves its left edge by half the change, +16.7,
                    // keeping the centre.
                    if (Math.Abs(image.CropRect.Width / image.CropRect.Height - defaultRect.Width / defaultRect.Height) > 0.01)
                    {
                        float width = image.CropRect.Width;
                        float height = image.CropRect.Height;
                        if (defaultRect.Height >= defaultRect.Width)
                        {
                            width = image.CropRect.Height * (defaultRect.Width / defaultRect.Height);
                        }
                        else
                        {
                            height = image.CropRect.Width * (defaultRect.Height / defaultRect.Width);
                        }
                        image.CropRect = new RectangleF(
                            image.CropRect.Left - (width - image.CropRect.Width) / 2,
                            image.CropRect.Top - (height - image.CropRect.Height) / 2,
                            width,
                            height);
                    }
                }

                // ShowDialog(Parent) makes the control's parent the dialog's owner.
                if (cropForm.ShowDialog(Parent) == DialogResult.OK)
                {
                    if (!image.CropRect.IsEmpty)
                    {
                        if (_defaultCrop.ContainsKey(image.image.Size))
                        {
                            _defaultCrop[image.image.Size] = image.CropRect;
                        }
                        else
                        {
                            _defaultCrop.Add(image.image.Size, image.CropRect);
                        }
                    }
                    Dirty = true;
                    OnIsiObjChanged(new IDCardEventArgs(image));
                }
                else
                {
                    image.DisposeImage();
                }
            }
            Invalidate();
        }

        /// <summary>
        /// Disposes the background image and its source stream together; fields that are already
        /// null are skipped.
        /// </summary>
        private void ReleaseImage()
        {
            if (m_cardBackground != null)
            {
                m_cardBackground.Dispose();
            }
            m_cardBackground = null;
            if (m_backgroundStream != null)
            {
                m_backgroundStream.Dispose();
            }
            m_backgroundStream = null;
        }

#region Image Crop Handlers

        /// <summary>
        /// Returns an image turned upright by its EXIF orientation, or by forcedAngle when
        /// forceRotation is set, optionally mirrored, and shrunk so neither side exceeds
        /// MaxImageSize when ScaleImages is set. With no change needed it returns imgOld itself,
        /// otherwise a new Bitmap; imgOld is never disposed here.
        /// </summary>
        public static Image ResizeRotateImage(ref Image imgOld, bool ScaleImages, int MaxImageSize, bool forceRotation = false, int forcedAngle = 0)
        {
            //parse EXIF data from the image
            Hashtable pTable = ParseExif(imgOld);

            //prep variables to store orientation information
            int iRotate = 0;
            bool bFlip = false;

            //check for the orientation exif data
            if ((pTable != null) && pTable.ContainsKey("Orientation") && !forceRotation)
            {
                //strip out the portion we want
                string sOrientation = pTable["Orientation"].ToString();
                // Orientation text comes from ParseExif: visual bottom gives 180, visual left 90,
                // visual right 270, anything else 0.
                if (sOrientation.StartsWith("Row 0 (top)"))
                {
                    if (sOrientation.StartsWith("Row 0 (top) is visual bottom"))
                    {
                        iRotate = 180;
                    }
                    else if (sOrientation.StartsWith("Row 0 (top) is visual left"))
                    {
                        iRotate = 90;
                    }
                    else if (sOrientation.StartsWith("Row 0 (top) is visual right"))
                    {
                        iRotate = 270;
                    }
                    else
                    {
                        iRotate = 0;
                    }
                }

                if (sOrientation.Contains("col 0 (left)"))
                {
                    //flag for a flip
                    bFlip = true;
                }
            }
            else if (forceRotation == true)
            {
                iRotate = forcedAngle;
            }
            //Check for alterations
            if ((ScaleImages == true && (imgOld.Width > MaxImageSize || imgOld.Height > MaxImageSize) || iRotate != 0) | bFlip == true)
            {
                System.Drawing.Bitmap newImg = null;

                float fixedScale = 1;
                if (ScaleImages == true)
                {
                    if (imgOld.Width > MaxImageSize || imgOld.Height > MaxImageSize)
                    {
                        // One factor for both sides keeps the aspect: 4000 by 3000 with a limit of
                        // 1000 gives 4, so 1000 by 750.
                        fixedScale = Math.Max((float)imgOld.Width / MaxImageSize, (float)imgOld.Height / MaxImageSize);
                    }
                }

                RectangleF CopyRect = new RectangleF(0, 0, imgOld.Width, imgOld.Height);//the copy rectangle, used to help transform the image.
                RectangleF NewRect;     //the new rectangle, used to transform the image
                NewRect = new RectangleF();

                //if it's a 90 or 270 rotation,
                //reverse the new image width height to avoid warping
                if (iRotate == 90 || iRotate == 270)
                {
                    // Quarter turns swap the bitmap's sides, while NewRect keeps the unturned size
                    // because it is drawn in the rotated space.
                    newImg = new Bitmap(Convert.ToInt32(imgOld.Height / fixedScale), Convert.ToInt32(imgOld.Width / fixedScale));
                    NewRect = new RectangleF(0, 0, newImg.Height, newImg.Width);
                }
                else
                {
                    newImg = new Bitmap(Convert.ToInt32(imgOld.Width / fixedScale), Convert.ToInt32(imgOld.Height / fixedScale));
                    NewRect = new RectangleF(0, 0, newImg.Width, newImg.Height);
                }

                //return a new bitmap, using the adjusted coordinates & dimensions

                using (System.Drawing.Graphics newGFX = System.Drawing.Graphics.FromImage(newImg))
                {
                    newGFX.InterpolationMode = InterpolationMode.HighQualityBicubic;

                    if (iRotate != 0)
                    {
                        // Turns about the bitmap's centre: move the origin there, rotate, then
                        // move back by half the unturned size, so a 90-degree turn of a 1000 by
                        // 750 image fills a 750 by 1000 bitmap.
                        newGFX.TranslateTransform(Convert.ToSingle(newImg.Width / 2), Convert.ToSingle(newImg.Height / 2));
                        if (bFlip == true)
                        {
                            newGFX.ScaleTransform(-1, 1);
                        }
                        newGFX.RotateTransform(iRotate);
                        if (iRotate == 90 || iRotate == 270)
                        {
                            newGFX.TranslateTransform(-Convert.ToSingle(newImg.Height / 2), -Convert.ToSingle(newImg.Width / 2));
                        }
                        else
                        {
                            newGFX.TranslateTransform(-Convert.ToSingle(newImg.Width / 2), -Convert.ToSingle(newImg.Height / 2));
                        }


                    }
                    else if (bFlip == true)
                    {
                        // no rotation, but we need to mirror
                        newGFX.TranslateTransform(Convert.ToSingle(newImg.Width), 0);
                        newGFX.ScaleTransform(-1, 1);
                    }

                    newGFX.DrawImage(imgOld, NewRect, CopyRect, GraphicsUnit.Pixel);
                }
                return newImg;
            }

            //no alteration required, return the original image
            return imgOld;
        }

        /// <summary>
        /// Collects a few EXIF properties into string-keyed entries, turning the orientation,
        /// sensitivity, metering, light-source and flash codes into text. Each property is read in
        /// its own try, so a short or unexpected value, or a repeated key, loses only that entry.
        /// </summary>
        public static Hashtable ParseExif(System.Drawing.Image img)
        {
            Encoding utf8 = Encoding.UTF8;
            string sTag = null;
            Hashtable tmpTable = new Hashtable();
            foreach (System.Drawing.Imaging.PropertyItem pItem in img.PropertyItems)
            {
                try
                {
                    // Property IDs are compared as upper-case hex strings without leading zeros.
                    switch ((pItem.Id.ToString("X")))
                    {
                        case "10E":
                            // Nul characters are removed before trimming so padded strings count
                            // as empty.
                            sTag = utf8.GetString(pItem.Value).Replace('\0'.ToString(), string.Empty).Trim();
                            if (string.IsNullOrEmpty(sTag) == false)
                            {
                                tmpTable.Add("Description", sTag);
                            }
                            break;
                        case "10F":
                            if (string.IsNullOrEmpty(utf8.GetString(pItem.Value).Trim()) == false)
                            {
                                tmpTable.Add("Make", utf8.GetString(pItem.Value));
                            }
                            break;
                        case "110":
                            if (string.IsNullOrEmpty(utf8.GetString(pItem.Value).Trim()) == false)
                            {
                                tmpTable.Add("Model", utf8.GetString(pItem.Value));
                            }
                            break;
                        case "112":
                            // Orientation codes 1 to 8 become the text ResizeRotateImage parses.
                            short Rot = BitConverter.ToInt16(pItem.Value, 0);
                            switch (Rot)
                            {
                                case 1:
                                    sTag = "Row 0 (top) is visual top of image. Column 0 (left) is visual left of image.";
                                    break;
                                case 2:
                                    sTag = "Row 0 (top) is visual top of image. Column 0 (left) is visual right of image.";
                                    break;

                                case 3:
                                    sTag = "Row 0 (top) is visual bottom of image. Column 0 (left) is visual right of image.";
                                    break;

                                case 4:
                                    sTag = "Row 0 (top) is visual bottom of image. Column 0 (left) is visual left of image.";
                                    break;

                                case 5:
                                    sTag = "Row 0 (top) is visual left of image. Column 0 (left) is visual top of image.";
                                    break;

                                case 6:
                                    sTag = "Row 0 (top) is visual left of image. Column 0 (left) is visual bottom of image.";
                                    break;

                                case 7:
                                    sTag = "Row 0 (top) is visual right of image. Column 0 (left) is visual bottom of image.";
                                    break;

                                case 8:
                                    sTag = "Row 0 (top) is visual right of image. Column 0 (left) is visual top of image.";
                                    break;

                                default:
                                    sTag = "Unknown Key";
                                    break;
                            }
                            tmpTable.Add("Orientation", sTag);
                            break;
                        case "131":
                            if (string.IsNullOrEmpty(utf8.GetString(pItem.Value).Trim()) == false)
                            {
                                tmpTable.Add("Software", utf8.GetString(pItem.Value));
                            }
                            break;
                        case "9003":
                            tmpTable.Add("Date Taken", BitConverter.ToInt32(pItem.Value, 0));
                            break;
                        case "9004":
                            tmpTable.Add("Date Digitized", BitConverter.ToInt32(pItem.Value, 0));
                            break;
                        case "829A":
                            // Rational values: numerator over denominator with integer division.
                            tmpTable.Add("Exposure Time", (BitConverter.ToInt32(pItem.Value, 0) / BitConverter.ToInt32(pItem.Value, 4)).ToString("R"));
                            break;
                        case "829D":
                            tmpTable.Add("F Number", "F" + (BitConverter.ToInt32(pItem.Value, 0) / BitConverter.ToInt32(pItem.Value, 4)).ToString("R"));
                            break;
                        case "8827":
                            tmpTable.Add("ISO Speed", BitConverter.ToInt16(pItem.Value, 0).ToString());
                            break;
                        case "8829":
                            short iSensitivity = BitConverter.ToInt16(pItem.Value, 0);
                            switch (iSensitivity)
                            {
                                case 1:
                                    sTag = "Standard Sensitivity";
                                    break;

                                case 2:
                                    sTag = "Low Gain Up Sensitivity";
                                    break;

                                case 3:
                                    sTag = "High Gain Up Sensitivity";
                                    break;

                                case 4:
                                    sTag = "Low Gain Down Sensitivity";
                                    break;

                                case 5:
                                    sTag = "High Gain Down Sensitivity";
                                    break;

                                case 6:
                                    sTag = "Low Gain Up Sensitivity";
                                    break;

                                case 7:
                                    sTag = "High Gain Up Sensitivity";
                                    break;

                                case 8:
                                    sTag = "High Gain Down Sensitivity";
                                    break;

                                default:
                                    sTag = "Unknown Key";
                                    break;
                            }
                            tmpTable.Add("Sensitivity", sTag);
                            break;
                        case "9201":
                            tmpTable.Add("Shutter Speed", (BitConverter.ToInt32(pItem.Value, 0) / BitConverter.ToInt32(pItem.Value, 4)).ToString("R") + " EV");
                            break;
                        case "9207":
                            short iMetering = BitConverter.ToInt16(pItem.Value, 0);
                            switch (iMetering)
                            {
                                case 1:
                                    sTag = "Average";
                                    break;

                                case 2:
                                    sTag = "CenterWeightedAverage";
                                    break;

                                case 3:
                                    sTag = "Spot";
                                    break;

                                case 4:
                                    sTag = "MultiSpot";
                                    break;

                                case 5:
                                    sTag = "Multi-Segment";
                                    break;

                                case 6:
                                    sTag = "Partial";
                                    break;

                                default:
                                    sTag = "Unknown Key";
                                    break;
                            }
                            tmpTable.Add("Metering Mode", sTag);
                            break;
                        case "9208":
                            short iLightSource = BitConverter.ToInt16(pItem.Value, 0);
                            switch (iLightSource)
                            {
                                case 1:
                                    sTag = "Daylight";
                                    break;

                                case 2:
                                    sTag = "Fluorescent";
                                    break;

                                case 3:
                                    sTag = "Tungsten";
                                    break;

                                case 10:
                                    sTag = "Flash";
                                    break;

                                case 17:
                                    sTag = "Standard Light A";
                                    break;

                                case 18:
                                    sTag = "Standard Light B";
                                    break;

                                case 19:
                                    sTag = "Standard Light C";
                                    break;

                                case 20:
                                    sTag = "D55";
                                    break;

                                case 21:
                                    sTag = "D65";
                                    break;

                                case 22:
                                    sTag = "D75";
                                    break;

                                default:
                                    sTag = "Unknown Key";
                                    break;
                            }
                            tmpTable.Add("Light Source", sTag);
                            break;
                        case "9209":
                            short iFlash = BitConverter.ToInt16(pItem.Value, 0);
                            switch (iFlash)
                            {
                                case 1:
                                    sTag = "Flash Fired";
                                    break;

                                case 5:
                                    sTag = "Flash Fired - Strobe Light Not Detected";
                                    break;

                                case 7:
                                    sTag = "Flash Fired - Strobe Light Detected";
                                    break;

                                default:
                                    sTag = "Flash Did Not Fire";
                                    break;
                            }
                            tmpTable.Add("Flash Mode", sTag);
                            break;
                        case "920A":
                            tmpTable.Add("Focal Length", (BitConverter.ToInt32(pItem.Value, 0) / BitConverter.ToInt32(pItem.Value, 4)).ToString("R") + "mm");
                            break;
                    }

                }
                catch
                {
                }
            }
            return tmpTable;
        }

        /// <summary>
        /// Reads the whole file into a memory stream kept in m_backgroundStream, so the file itself
        /// is not held open; any earlier background is released first.
        /// </summary>
        public Image GetImageFromFile(string Filename)
        {
            try
            {
                ReleaseImage();
                m_backgroundStream = new MemoryStream(File.ReadAllBytes(Filename));
                return Image.FromStream(m_backgroundStream);
            }
            catch (Exception ex)
            {
                // Load failures carry the file name and the cause.
                throw new ApplicationException("Unable to load the image " + Filename + "." + Environment.NewLine + Environment.NewLine + ex.Message, ex);
            }
        }
#endregion

#region Members the program calls

        string m_fileName;
        bool m_loaded;
        ViewMode m_viewMode;
        System.Data.DataRow m_dataRow;
        /// <summary>
        /// Back side card, created on first use by BackSide.
        /// </summary>
        CardCtl m_back;

        /// <summary>
        /// Name of the layout file (in the folder LoadCard/SaveCard are given); the program also
        /// calls it CardName, TemplateName, LayoutName, TemplateFile and WorkSession.
        /// </summary>
        public string FileName { get { return m_fileName; } set { m_fileName = value; } }
        /// <summary>
        /// Aliases for FileName, all sharing one field.
        /// </summary>
        public string CardName { get { return FileName; } set { FileName = value; } }
        public string TemplateName { get { return FileName; } set { FileName = value; } }
        public string LayoutName { get { return FileName; } set { FileName = value; } }
        public string TemplateFile { get { return FileName; } set { FileName = value; } }
        public string WorkSession { get { return FileName; } set { FileName = value; } }
        /// <summary>
        /// Fallback folder for LoadCard and SaveCard when they get a null folder.
        /// </summary>
        public string FilePath { get; set; }
        public string ImagePath { get { return DataDirectory; } set { DataDirectory = value; } }
        public bool Modified { get { return Dirty; } set { Dirty = value; } }
        public bool IsLoaded { get { return m_loaded; } }
        /// <summary>
        /// Same flag as LayoutSuspend, with a repaint on set.
        /// </summary>
        public bool IsLoading { get { return LayoutSuspend; } set { LayoutSuspend = value; Invalidate(); } }
        public bool Loading { get { return IsLoading; } set { IsLoading = value; } }
        /// <summary>
        /// Disabled means view only: the mouse, key and screen-aid code all check Enabled.
        /// </summary>
        public bool EditMode { get { return Enabled; } set { Enabled = value; } }
        public bool Locked { get { return !EditMode; } set { EditMode = !value; } }
        public bool GridVisible { get { return Grid; } set { Grid = value; } }
        public Font ExtendedFont { get { return Font; } set { Font = value; } }
        /// <summary>
        /// Starts at the save format version.
        /// </summary>
        public int Version { get; set; } = SerializeVersion;
        public string Paragon { get; set; }

        /// <summary>
        /// Settings the program keeps with the control; the control itself does not read them.
        /// </summary>
        public bool DisplayControls, WorkVisible, DisplayRulers, ZoomToFit = true, RedrawCard, ForceToQuarterLevel, UpdateLastPrinted;
        /// <summary>
        /// DataSource drives RecordCount when it is a DataTable or DataView.
        /// </summary>
        public object CustomView, DataSource;
        public string MeasurementUnit;
        public string[] MeasurementUnits;

        /// <summary>
        /// True when anti-aliasing is on; setting it switches shape smoothing and text hinting
        /// together.
        /// </summary>
        public bool HighQuality
        {
            get { return Smoothing == SmoothingMode.AntiAlias; }
            set
            {
                Smoothing = value ? SmoothingMode.AntiAlias : SmoothingMode.None;
                TextRendering = value ? TextRenderingHint.AntiAliasGridFit : TextRenderingHint.SystemDefault;
            }
        }

        public PageSettings PageSettings { get { return CardPageSettings; } set { CardPageSettings = value; } }
        /// <summary>
        /// Null is ignored.
        /// </summary>
        public PageSettings CardSettings { get { return PageSettings; } set { if (value != null) PageSettings = value; } }
        public SmoothingMode SmoothingMode { get { return Smoothing; } set { Smoothing = value; } }
        public TextRenderingHint TextRenderingHint { get { return TextRendering; } set { TextRendering = value; } }
        /// <summary>False: the selected object is drawn without its handles.</summary>
        public bool ShowHighlight = true;
        public PageSettings PrintStyle { get { return PageSettings; } set { PageSettings = value; } }
        public CardTemplate Template { get { return CardTemplate; } }
        public CardTemplate PageLayout { get { return CardTemplate; } }
        /// <summary>
        /// new hides Control.Layout, the layout event, with the card orientation.
        /// </summary>
        public new CardLayout Layout { get { return CardLayout; } set { CardLayout = value; } }
        public CardLayout LayoutMode { get { return CardLayout; } set { CardLayout = value; } }
        /// <summary>
        /// Setting a view mode scales the card or shows or hides the back side, then repaints.
        /// </summary>
        public ViewMode ViewMode { get { return m_viewMode; } set { m_viewMode = value; ShowSides(value); Invalidate(); } }
        public ViewMode ActiveViewMode { get { return ViewMode; } set { ViewMode = value; } }
        public IsiObjectCollection Objects { get { return Fields; } }

        /// <summary>
        /// This control is the card's front; the back is a second card control it holds.
        /// </summary>
        public CardCtl FrontSide { get { return this; } }
        public CardCtl FrontCard { get { return this; } }
        public CardCtl FrontView { get { return this; } }
        public CardCtl Viewer { get { return this; } }
        public CardCtl DrawControl { get { return this; } }
        /// <summary>
        /// Created on first use; it is a full CardCtl with its own objects and background.
        /// </summary>
        public CardCtl BackSide { get { return m_back ?? (m_back = new CardCtl()); } }
        public CardCtl BackCard { get { return BackSide; } }
        public CardCtl BackView { get { return BackSide; } }

        /// <summary>
        /// Shows what a view mode asks for: the size modes scale the card (half, actual and double size);
        /// the back modes show the back card over this one, the both modes show it below this one, the others hide it.
        /// </summary>
        void ShowSides(ViewMode mode)
        {
            // Size modes set Zoom to 0.5, 1 or 2 and leave the back side as it is.
            if (mode == ViewMode.Small || mode == ViewMode.Medium || mode == ViewMode.Large)
            {
                Zoom = mode == ViewMode.Small ? 0.5F : mode == ViewMode.Medium ? 1 : 2;
                return;
            }
            bool both = mode == ViewMode.ViewModeCells || mode == ViewMode.ViewModeMap || mode == ViewMode.DataGridView || mode == ViewMode.PreviewPane;
            bool back = mode == ViewMode.ViewModeIDCard || mode == ViewMode.ViewModeCardExpress || mode == ViewMode.ImageView || mode == ViewMode.BackSideOnly || mode == ViewMode.BackOfCard;
            // The back is shown only inside a parent; any other mode, or no parent, hides it.
            bool show = Parent != null && (both || back);
            BackSide.Visible = show;
            if (!show) return;
            Parent.Controls.Add(BackSide);
            // The back copies this card's type and orientation so both sides match.
            BackSide.CardType = CardType; BackSide.CardLayout = CardLayout;
            BackSide.Dock = both ? DockStyle.Bottom : DockStyle.Fill;
            // Half the parent's height, which matters only when docked at the bottom, since Fill
            // takes the parent's space.
            BackSide.Height = Parent.ClientSize.Height / 2;
            // Docking runs from the last child to the first: below this card, the back takes its edge first; over it, it covers it.
            if (both) { BackSide.BringToFront(); BringToFront(); }
            else { BringToFront(); BackSide.BringToFront(); }
        }

        /// <summary>
        /// Scale of the card on the control; setting it sizes the control to the card at that scale.
        /// </summary>
        public float Zoom
        {
            // Reads back the fit scale. After setting Zoom 1 for a 3.370 by 2.125 card at 96 dpi
            // the control is 347 by 228 and this returns about 0.9985, because the sizes were cut
            // to whole pixels.
            get { using (Graphics g = CreateGraphics()) return GetGraphicsScale(g); }
            set
            {
                // Undocked where it stands, the card keeps the size set here.
                Point at = Location;
                // Docking would override the size set below, so the control is undocked at its
                // current place.
                Dock = DockStyle.None;
                Location = at;
                using (Graphics g = CreateGraphics())
                {
                    SizeF s = m_cardTemplate.m_cardSize.Size;
                    if (m_cardLayout != CardLayout.Landscape) s = new SizeF(s.Height, s.Width);
                    // Card plus Margin on both sides, in inches times dpi times zoom.
                    Size = new Size((int)((s.Width + 2 * Margin) * g.DpiX * value), (int)((s.Height + 2 * Margin) * g.DpiY * value));
                }
            }
        }

        /// <summary>
        /// The record shown: setting it writes each column's value into the fields of that name.
        /// </summary>
        public System.Data.DataRow DataRow
        {
            get { return m_dataRow; }
            set
            {
                m_dataRow = value;
                if (value == null) return;
                // Each column writes into the fields of the column's name; DBNull becomes an empty
                // string.
                foreach (System.Data.DataColumn c in value.Table.Columns)
                {
                    SetFieldText(c.ColumnName, Convert.ToString(value[c]));
                }
            }
        }

        public System.Data.DataRow Record { get { return DataRow; } set { DataRow = value; } }

        /// <summary>
        /// Counts rows of a DataTable or DataView source; otherwise 1 with a record set and 0
        /// without.
        /// </summary>
        public int RecordCount
        {
            get
            {
                if (DataSource is System.Data.DataTable) return ((System.Data.DataTable)DataSource).Rows.Count;
                if (DataSource is System.Data.DataView) return ((System.Data.DataView)DataSource).Count;
                return m_dataRow == null ? 0 : 1;
            }
        }

        /// <summary>
        /// Index of the row in its own table, or -1 with no record.
        /// </summary>
        public int RecordIndex { get { return m_dataRow == null ? -1 : m_dataRow.Table.Rows.IndexOf(m_dataRow); } }

        /// <summary>
        /// Returns the n-th ImageRect in list order, counting from zero, or null. The
        /// post-decrement counts down: for n 1, the first image sees 1 (no match, n becomes 0) and
        /// the second sees 0.
        /// </summary>
        ImageRect ImageAt(int n)
        {
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if (io is ImageRect && n-- == 0) return (ImageRect)io;
            }
            return null;
        }

        /// <summary>
        /// The background image of one side of the card; Scale is kept for the program, the control draws the image card-sized.
        /// </summary>
        public class SideImage
        {
            CardCtl m_card;
            public float Scale;
            public SideImage(CardCtl card) { m_card = card; }
            /// <summary>
            /// Reads and writes the card's background through CardBackground, so setting it decodes
            /// the image.
            /// </summary>
            public string FileName { get { return m_card.CardBackground; } set { m_card.CardBackground = value; } }
        }

        SideImage m_frontImage;
        public SideImage FrontImage { get { return m_frontImage ?? (m_frontImage = new SideImage(this)); } }
        /// <summary>
        /// Background of the back card, which is created if needed.
        /// </summary>
        public SideImage BackImage { get { return BackSide.FrontImage; } }
        public bool ChkSoftLinkOnEdit;
        /// <summary>The loaded layout's name; setting the document to null unloads the card.</summary>
        public string FieldText { get { return FileName ?? ""; } }
        /// <summary>
        /// Setting a name only renames; the layout is not loaded.
        /// </summary>
        public string Document { get { return FileName; } set { if (value == null) Clear(); else FileName = value; } }

        /// <summary>
        /// Names of all objects in list order, repeats and empty names included; names held inside
        /// multi-fields are not listed.
        /// </summary>
        public ArrayList FieldNames
        {
            get
            {
                ArrayList names = new ArrayList();
                foreach (IsiObject io in m_isiObjectCollection) names.Add(io.FieldName);
                return names;
            }
        }

        public bool Contains(string fieldName) { return HasField(fieldName); }
        public bool ContainsElement(string fieldName) { return HasField(fieldName); }
        public void SetFieldBarCode(string fieldName, string value) { SetFieldText(fieldName, value); }
        public void SetFieldVisible(string fieldName, bool visible) { SetVisible(fieldName, visible); }
        public RectangleF GetElementBounds(string fieldName, bool normalized) { return GetFieldBounds(fieldName, normalized); }
        public RectangleF GetImageRectangle(string fieldName, bool normalized) { return GetFieldBounds(fieldName, normalized); }
        public void LoadImage(string fieldName, string imageFile) { SetFieldImage(fieldName, imageFile); }
        public void LoadImage(string fieldName, string imageFile, RectangleF bounds) { SetFieldImage(fieldName, imageFile, bounds); }

        /// <summary>The control has no scanner link; the program's scanner code (TwainLib) does the work.</summary>
        public static void TurnTwainOff(Form owner) { }

        /// <summary>
        /// First and second images in list order, which PhotoPath and SignaturePath report.
        /// </summary>
        public ImageRect Image1 { get { return ImageAt(0); } }
        public ImageRect Image2 { get { return ImageAt(1); } }
        public string PhotoPath { get { return Image1 == null ? "" : Image1.ImageFilename; } }
        public string SignaturePath { get { return Image2 == null ? "" : Image2.ImageFilename; } }

        /// <summary>
        /// Empties the object list and forgets the file name; background, template and Dirty are
        /// left as they are.
        /// </summary>
        public void Clear()
        {
            m_isiObjectCollection.Clear();
            m_selectedObject = null;
            FileName = null;
            m_loaded = false;
            Invalidate();
        }

        /// <summary>
        /// Empties every field's value.
        /// </summary>
        public void ClearValues()
        {
            // Drops the record; the loop below empties the text values.
            m_dataRow = null;
            foreach (IsiObject io in m_isiObjectCollection)
            {
                // Multi-fields clear each of their fields; plain text clears only when bound to a
                // field name, so fixed captions stay.
                if (io is MultiField)
                    foreach (string f in ((MultiField)io).Fields) ((MultiField)io).SetFieldText(f, "");
                else if (io is TextRect && io.FieldName != "")
                    ((TextRect)io).Text = "";
            }
            Invalidate();
        }

        /// <summary>
        /// Checks each object's own name and the fields inside each multi-field.
        /// </summary>
        public bool HasField(string fieldName)
        {
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if (io.FieldName == fieldName || (io is MultiField && ((MultiField)io).HasField(fieldName))) return true;
            }
            return false;
        }

        public bool ContainsField(string fieldName) { return HasField(fieldName); }
        public void RemoveField(string fieldName) { DeleteField(fieldName); }
        public void SetStaticValue(string fieldName, string value) { SetFieldText(fieldName, value); }

        /// <summary>
        /// Sets the file on every image bound to the field.
        /// </summary>
        public void SetFieldImage(string fieldName, string imageFile)
        {
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if (io is ImageRect && io.FieldName == fieldName) ((ImageRect)io).ImageFilename = imageFile;
            }
            Invalidate();
        }

        /// <summary>
        /// Also moves the images to bounds unless bounds is empty.
        /// </summary>
        public void SetFieldImage(string fieldName, string imageFile, RectangleF bounds)
        {
            SetFieldImage(fieldName, imageFile);
            // An empty bounds leaves the images where they are.
            if (bounds.IsEmpty) return;
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if (io is ImageRect && io.FieldName == fieldName) { io.Location = bounds.Location; io.Size = bounds.Size; }
            }
            Invalidate();
        }

        /// <summary>
        /// Card-unit bounds of the first element bound to the field, or an empty rectangle.
        /// </summary>
        public RectangleF GetFieldBounds(string fieldName, bool normalized)
        {
            // First object in list order with that name; normalized passes the rectangle through
            // IsiObject.NormalizeRect.
            foreach (IsiObject io in m_isiObjectCollection)
            {
                if (io.FieldName == fieldName)
                {
                    RectangleF r = new RectangleF(io.Location, io.Size);
                    return normalized ? IsiObject.NormalizeRect(r) : r;
                }
            }
            return RectangleF.Empty;
        }

        /// <summary>
        /// Opens the layout file name in folder; size gets the file's length.
        /// </summary>
        public bool LoadCard(string folder, string name, ref int size)
        {
            // Folder falls back to FilePath, then to empty for the working directory; a missing
            // file throws from FileInfo.Length before any loading.
            string file = Path.Combine(folder ?? FilePath ?? "", name);
            size = (int)new FileInfo(file).Length;
            // DeserializeCards returns true or throws, so m_loaded is true whenever this line
            // completes.
            m_loaded = DeserializeCards(file);
            // Only the bare name is kept, not the folder.
            FileName = name;
            return m_loaded;
        }

        public bool LoadFile(string folder, string name, ref int size) { return LoadCard(folder, name, ref size); }
        public bool LoadTemplate(string folder, string name, ref int size) { return LoadCard(folder, name, ref size); }

        /// <summary>
        /// Same folder fallback; FileName is updated after SerializeCards returns, including after
        /// an error it showed and swallowed.
        /// </summary>
        public void SaveCard(string folder, string name)
        {
            SerializeCards(Path.Combine(folder ?? FilePath ?? "", name));
            FileName = name;
        }

        /// <summary>
        /// A document printing this card once on its page settings and printer.
        /// </summary>
        public PrintDocument CreatePrintDocument(bool roundedCorners, bool printPreview)
        {
            // One page per print: the handler never sets HasMorePages.
            PrintDocument pd = new PrintDocument();
            // Cloned, so changes the document makes stay off the template's settings.
            pd.DefaultPageSettings = (PageSettings)CardPageSettings.Clone();
            // An empty name leaves the document on the default printer.
            if (!string.IsNullOrEmpty(PrinterName)) pd.PrinterSettings.PrinterName = PrinterName;
            // Prints through PrintCardMulti, which draws at the Graphics origin without the
            // template's margins.
            pd.PrintPage += delegate(object sender, PrintPageEventArgs e) { PrintCardMulti(e.Graphics, printPreview, roundedCorners); };
            return pd;
        }

        /// <summary>
        /// The text takes this control's Font.
        /// </summary>
        public TextRect AddText(Point p, RectangleF rect, string text, Guid id, bool showBorder) { return AddObject(p, rect, text, Font, showBorder); }
        public BarcodeRect AddBarcode(Point p, RectangleF rect, string text) { return AddObject(p, rect, text); }
        public ImageRect AddImage(Point p, RectangleF rect, string imageFile, bool showBorder) { return AddObject(p, rect, imageFile, showBorder); }
        public Line AddLine(Point p, SizeF size, Color color, int lineWidth) { return AddObject(p, size, color, lineWidth); }
        public Rect AddRectangle(Point p, RectangleF rect, Color color, int lineWidth) { return AddObject(p, rect, color, lineWidth); }
        public Oval AddOval(Point p, RectangleF rect, Color color, int lineWidth, bool filled) { return AddObject(p, rect, color, lineWidth, filled); }

        /// <summary>
        /// A text bound to the condition's field (the value and alternate texts are not kept).
        /// </summary>
        public MultiField AddConditional(Point p, RectangleF rect, Guid id, string caption, string condition, string value, string alternate, string suffix)
        {
            return AddObject(p, rect, Font, condition);
        }

        /// <summary>
        /// A joined text starting with field1; MultiField.AddCondition appends the others.
        /// </summary>
        public MultiField AddMultiField(Point p, RectangleF rect, Guid id, string caption, string field1, string text)
        {
            return AddObject(p, rect, Font, field1);
        }

#endregion

        /// <summary>
        /// Reads one SOAP envelope at a time, so the objects a .soap layout holds one after another
        /// come back in order (the SOAP reader alone reads past the first one).
        /// </summary>
        class SoapSequenceFormatter : IFormatter
        {
            /// <summary>
            /// SOAP formatter this wrapper hands every call to; writing goes straight through.
            /// </summary>
            SoapFormatter m_soap = new SoapFormatter();
            public SerializationBinder Binder { get { return m_soap.Binder; } set { m_soap.Binder = value; } }
            public StreamingContext Context { get { return m_soap.Context; } set { m_soap.Context = value; } }
            public ISurrogateSelector SurrogateSelector { get { return m_soap.SurrogateSelector; } set { m_soap.SurrogateSelector = value; } }

            public void Serialize(Stream st, object graph)
            {
                m_soap.Serialize(st, graph);
            }

            public object Deserialize(Stream st)
            {
                // Copies bytes until the closing envelope tag has just been read, then
                // deserializes only that copy. match counts tag bytes seen in a row; a byte that
                // breaks the run restarts the count at 1 if it equals the tag's first byte,
                // otherwise at 0.
                byte[] end = Encoding.ASCII.GetBytes("</SOAP-ENV:Envelope>");
                MemoryStream ms = new MemoryStream();
                int b, match = 0;
                while (match < end.Length && (b = st.ReadByte()) >= 0)
                {
                    ms.WriteByte((byte)b);
                    match = (b == end[match]) ? match + 1 : (b == end[0] ? 1 : 0);
                }
                // Rewound so the SOAP reader starts at the envelope's first byte.
                ms.Position = 0;
                return m_soap.Deserialize(ms);
            }
        }
    }
}
