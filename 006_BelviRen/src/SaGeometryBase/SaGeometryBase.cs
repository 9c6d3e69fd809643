using System;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using BelviRen.GsaGeometry;

namespace BelviRen.SaGeometryBase
{
    /// <summary>
    /// Represents an object of GSA geometrical significance
    /// </summary>
    [Serializable]
    public abstract class SaGeometryBase
        : ISaGeometryBase
    {
        /// <summary>
        /// Private backing delegate so the public event accessors can stay explicit.
        /// </summary>
        private event EventHandler GeometryChangedEventHandler;

        /// <summary>
        /// An event indicating something in the geometry has changed
        /// </summary>
        public event EventHandler GeometryChanged
        {
            add { GeometryChangedEventHandler += value; }
            remove { GeometryChangedEventHandler -= value; }
        }

        /// <summary>
        /// Call this method to raise GeometryChanged event
        /// </summary>
        protected void RaiseGeometryChanged()
        {
            // The event is raised with null event arguments, not EventArgs.Empty.
            if (GeometryChangedEventHandler != null)
                GeometryChangedEventHandler(this, null);
        }

        /// <summary>
        /// Parameterless constructor
        /// </summary>
        public SaGeometryBase() : base()
        {
            // -1 marks an Id or parent geometry Id that has not been assigned yet.
            Id = -1;
            GeometryId = -1;
            InvokedSaName = string.Empty;
            InvokedSaId = -1;
            InvokedSaGeometryId = -1;
            IsInvokedSa = false;
            IsStale = false;
        }

        private string CodesField = string.Empty;

        /// <summary>
        /// Subclasses return a non-empty code here to override the stored Codes.
        /// </summary>
        protected virtual string GetAlternateCode()
        {
            return string.Empty;
        }

        /// <summary>
        /// The unique identifer this SA Geometry object is assigned
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// The code or list of Codes assigned to this SA Geometry object
        /// </summary>
        public string Codes
        {
            get
            {
                // A code that is only whitespace counts as no override; the stored Codes are used
                // then.
                string special = this.GetAlternateCode().Trim();
                return special == string.Empty ? CodesField : special;
            }
            set { this.CodesField = value; }
        }

        /// <summary>
        /// The identifer of the parent SA Geometry object
        /// </summary>
        public int GeometryId { get; set; }

        private bool _Exists = true;

        /// <summary>
        /// Subclasses can override this to compute existence; the setter only changes the stored
        /// flag.
        /// </summary>
        protected virtual bool DoIExist()
        {
            return _Exists;
        }

        /// <summary>
        /// Gets or sets if the SAS compiler treats this object as existing or not
        /// </summary>
        public bool Exists
        {
            get { return this.DoIExist(); }
            set { _Exists = value; }
        }

        public string SpecialCodes
        {
            get { return _SpecialCodes; }
            set { _SpecialCodes = value; }
        }

        private string _SpecialCodes = string.Empty;

        private bool IsHiddenField = false;

        /// <summary>
        /// Hidden if either the stored flag or the subclass override says so; setting false cannot
        /// clear the override.
        /// </summary>
        protected virtual bool OverrideIsHidden()
        {
            return false;
        }

        /// <summary>
        /// Gets or sets if the SA Compiler hides this object from view
        /// </summary>
        public bool IsHidden { get { return this.IsHiddenField || this.OverrideIsHidden(); } set { this.IsHiddenField = value; } }

        /// <summary>
        /// The name of the SA which created this SA geometry object (if it came from a nested SA)
        /// </summary>
        public string InvokedSaName { get; set; }
        /// <summary>
        /// The sequential Id of the geometry object within the list of sub-assembly geometry defined in and invoked by the Core Model (GsaIntlClasses.cs)
        /// </summary>
        public int InvokedSaGeometryId { get; set; }
        /// <summary>
        /// The Id of the geometry object within the list of its parent sub-assembly defined in and invoked by its parent sub-assembly (GsaIntlClasses.cs)
        /// </summary>
        public int InvokedSaId { get; set; }
        /// <summary>
        /// Convert an SA geometry object to an invoked geometry object.
        /// This is called by an SA when a nested SA is compiled and its geometry is imported into the parent SA
        /// </summary>
        /// <param name="InvokedSaName">The name of the SA the Invoker is invoking</param>
        /// <param name="ActualId">The Id of the internal SA geometry list of the invoked geometry from the Core Model</param>
        /// <param name="ActualGeomId">The Parent Geometry Id of the parent SA geometry object from the Core Model</param>
        public virtual void ConvertToInvoked(string InvokedSaName, int ActualId, int ActualGeomId)
        {
            // The old Id and GeometryId are kept in the Invoked fields before being replaced, so
            // the order of these assignments matters.
            this.InvokedSaName = InvokedSaName;
            this.InvokedSaId = this.Id;
            this.InvokedSaGeometryId = this.GeometryId;
            this.Id = ActualId;
            this.GeometryId = ActualGeomId;
            this.IsInvokedSa = true;
        }

        /// <summary>
        /// Is this a compiled geometry object from a nested SA
        /// </summary>
        public bool IsInvokedSa { get; set; }

        /// <summary>
        /// Is this object newly added and needs to be inserted into the DB Model
        /// </summary>
        public bool IsStale { get; set; }

        private bool _IsAddedToModel = false;
        public bool IsAddedToModel
        {
            get { return this._IsAddedToModel; }
            set { this._IsAddedToModel = value; }
        }
    }
}
