using System;
using System.ComponentModel;
using System.Drawing;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.ReportSource;
using CrystalDecisions.Shared;
namespace BioCommandReports {
    /// <summary>
    /// Summary description for Cached Crystal Report
    /// </summary>
    [ToolboxBitmap(typeof(ExportOptions), "report.bmp")]
    public class CachedCrystalReportMain : Component, ICachedReport {
        #region Constructor
        public CachedCrystalReportMain() {
        }
        #endregion
        
        #region Public Methods
        /// <summary>
        /// Create the Report Document
        /// </summary>
        public virtual ReportDocument CreateReport() {
            // Each call builds a new CrystalReportMain, so every caller gets its own report
            // instance rather than a shared one.
            CrystalReportMain report = new CrystalReportMain();
            // Passing this component's Site on to the report keeps the report tied to the same
            // designer container as this component.
            report.Site = this.Site;
            return report;
        }
        
        /// <summary>
        /// This method provides Customized CacheKey values to the 
        /// Cache Manager. These values should uniquely identify the
        /// Report Document Clone stored in the Cache. When the
        /// request has been serviced the Appliction is responsible
        /// for clearing the report.
        /// </summary>
        /// <param name="request">Request Context</param>
        /// <returns>Customized Cache Key or null</returns>
        public virtual string GetCustomizedCacheKey(RequestContext request) {
            // Always null, so the cache manager uses its own default key and the request is never
            // used.
            return null;
        }
        #endregion
        
        #region Public Properties
        /// <summary>
        /// Gets or sets whether the object stored in the Cache
        /// is sharable between different users
        /// </summary>
        public virtual bool IsCacheable {
            // This method is required for the class to implement CrystalDecisions.ReportSource.ICachedReport
            get {
                // Always true. The setter ignores its value, so the cached report can never be
                // made unshareable at run time.
                return true;
            }
            set {

            }
        }
        /// <summary>
        /// Gets or sets whether the when logging on to the database 
        /// using CrystalDecisions.Shared.TableLogOnInfos 
        /// </summary>
        public virtual bool ShareDBLogonInfo {
            // This method is required for the class to implement CrystalDecisions.ReportSource.ICachedReport
            get {
                // Always false, so cached copies never carry another user's TableLogOnInfos.
                // Assignments have no effect.
                return false;
            }
            set {

            }
        }
        /// <summary>
        /// Gets or sets the TimeOut Value for the report
        /// that is stored in the Cache
        /// </summary>
        public virtual TimeSpan CacheTimeOut {
            // This method is required for the class to implement CrystalDecisions.ReportSource.ICachedReport
            get {

                // Always the library's default timeout. Values assigned to this property are
                // discarded.
                return CachedReportConstants.DEFAULT_TIMEOUT;
            }
            set {

            }
        }
        #endregion
        
    }
}
