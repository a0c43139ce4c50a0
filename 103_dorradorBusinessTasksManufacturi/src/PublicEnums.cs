namespace dorrador.BusinessTasks.Manufacturing.Components
{
	/// <summary>
	/// Holds the fixed choices for bill-of-materials handling as nested enums, so callers refer to
	/// them as PublicEnums.wfEnum...; the class itself has no members.
	/// </summary>
	public class PublicEnums
	{
		public enum wfEnumComponentDeleteTypes : int
		{
            /// <summary>
            /// Entire Manufacturing structure of this position should be deleted
            /// </summary>
            wfWithStructure = 1,

            /// <summary>
            /// Only the position should be deleted
            /// </summary>
            wfOnlyPosition = 2,
		}

        /// <summary>
        /// Values start at 1, so a default or unset 0 matches no position type.
        /// </summary>
        public enum wfEnumComponentPosTypes : int
        {
            /// <summary>
            /// Position is a manufacturing component
            /// </summary>
            wfComponentPosComponent = 1,

            /// <summary>
            /// Position is material
            /// </summary>
            wfComponentPosMaterial = 2,

            /// <summary>
            /// Position is an workprocess
            /// </summary>
            wfComponentPosWorkProcess = 3,

            /// <summary>
            /// Position is a text
            /// </summary>
            wfComponentPosText = 4,
            // The names the production-order reports use (tdComponentPosTypes: 1 Components, 2 Products, 3 Workprocesses).
            enumIn = wfComponentPosComponent, enumOut = wfComponentPosMaterial, wfEnumPosTypeProducts = wfComponentPosMaterial, enumInVorgang = wfComponentPosWorkProcess, wfECPT_Productions = wfComponentPosWorkProcess, wfEnumPosTypeWorkProcess = wfComponentPosWorkProcess, wfEnumPosTypeText = wfComponentPosText
        }

        /// <summary>
        /// Values start at 1, so 0 is never a valid process type; the numbers are fixed and should
        /// not be reordered.
        /// </summary>
        public enum wfEnumComponentSalesOrderProcessTypes : int
        {
            /// <summary>
            /// Create production proposal
            /// </summary>
            wfCreateProductionProposal = 1,

            /// <summary>
            /// Create production order stock proof
            /// </summary>
            wfCreateProductionOrderWithStockProof = 2,

            /// <summary>
            /// Create production order direct
            /// </summary>
            wfCreateProductionOrderDirect = 3,
        }
        /// <summary>
        /// tdComponents.Status of a bill-of-materials version.
        /// </summary>
        public enum wfEnumComponentStatus : int
        {
            wfComponentStatusDevelopment = 0,
            wfComponentStatusRelease = 1,
            wfComponentStatusObsolete = 2,
            wfComponentStatusBlock = 3,
            wfComponentStatusListOfParts = 4
        }
    }
}
