/*
 * Nested records that hold eleven yes/no checks for a unit, count how many pass, and pair a code
 * with a label.
 */
using Microsoft.UI.Xaml;
using System.Linq;

namespace BrileTra.Views;

public sealed partial class BuildingUnitsWindow : Window
{
    private sealed record UnitEvaluation(
        bool HasOwner,
        bool OwnerSharesComplete,
        bool HasAreaAndBuildingShare,
        bool HasCadastre,
        bool HasValidRentalData,
        bool HasInvoiceHolder,
        bool HasLegalClassification,
        bool HasLawfulNumbering,
        bool HasEvidence,
        bool HasMunicipalSubmission,
        bool HasTechnicalEvidence)
    {
        /// <summary>
        /// Rebuilds the array on each read and counts the true flags; with only HasOwner and
        /// HasCadastre set, it returns 2.
        /// </summary>
        public int CompletedChecks => new[]
        {
            HasOwner, OwnerSharesComplete, HasAreaAndBuildingShare, HasCadastre,
            HasValidRentalData, HasInvoiceHolder, HasLegalClassification,
            HasLawfulNumbering, HasEvidence, HasMunicipalSubmission,
            HasTechnicalEvidence
        }.Count(value => value);
        /// <summary>
        /// The 11 matches the flags listed above, so a new flag must be added to both the array and
        /// this count.
        /// </summary>
        public bool IsComplete => CompletedChecks == 11;
    }

    private sealed record RegistryOption(string Code, string Label);
}
