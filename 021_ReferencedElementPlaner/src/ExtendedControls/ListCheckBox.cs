using System;
using System.Windows.Forms;

namespace Referenced_Element_Planer.ExtendedControls
{

    /// <summary>
    /// A check box that carries an arbitrary object, so a checked row can be mapped back to the
    /// item it stands for.
    /// </summary>
    public class ListCheckBox : CheckBox
    {

        #region Fields (1) 

        // A generic object to link the list check box with an actual object.
        private Object obj;

        #endregion Fields 

        #region Constructors (2) 

        // Constructor 1, which does not assign an object.
        public ListCheckBox()
            : base()
        {

            // Assign the necessary control attributes.
            SetUp();

        }

        // Constructor 2, which assigns an object.
        public ListCheckBox(Object obj)
        {

            // Assign the object.
            Object = obj;

            // Assign the necessary control attributes.
            SetUp();

        }

        #endregion Constructors 

        #region Properties (1) 

        // Public accessor to the assigned object.
        /// <summary>
        /// Describes an object of type Object.
        /// <value>This feature describes an object</value>
        /// </summary>
        public Object Object
        {

            get { return (obj); }

            // The object can only be set through the constructor, so a box stays linked to the
            // same item for its whole life.
            private set { obj = value; }

        }

        #region Properties Desinger Dirty (1)

        /// <summary>
        /// The label of the box: the name of its object (the title of a linked model, a level with its
        /// elevation in meters).
        /// </summary>
        private string Label
        {
            get
            {
                if (obj is Autodesk.Revit.DB.Document document) return document.Title;
                if (obj is Autodesk.Revit.DB.Level level) return level.Name + " (" + feetToMeter(level.Elevation) + " m)";
                if (obj is Autodesk.Revit.DB.Element element) return element.Name;
                if (obj is Autodesk.Revit.DB.Category category) return category.Name;
                return string.Empty;
            }
        }

        #endregion Properties Desinger Dirty

        #endregion Properties 

        #region Private Methods (2) 

        // Configures common control attributes used by constructors 1 and 2.
        private void SetUp()
        {

            // A fixed size lets the panel set width and height itself, and zero vertical margin
            // keeps rows tightly stacked.
            this.AutoSize = false;
            this.Margin = new Padding(3, 0, 3, 0);
            this.Padding = new Padding(0);
            this.Text = Label;
        }

        /// <summary>
        /// Converts feet to meters rounded to three decimals, e.g. 10 ft gives 3.048 m and 1.5 ft
        /// gives 0.4572, which rounds to 0.457.
        /// </summary>
        private double feetToMeter(double feet)
        {
            double meters = 0.3048 * feet;
            return System.Math.Round(meters, 3);
        }

        #endregion Private Methods 

    }
}
