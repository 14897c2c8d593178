using System.Runtime.InteropServices;

namespace FenroNor.Swp
{
  /// <summary>
  /// Different states for products
  /// </summary>
  [GuidAttribute("0EE78BDE-E3B9-4301-B6AA-671E1E4E0FC5")]
  [ComVisible(true)]
  public enum ProductStatus
  {
    /// <summary>
    /// The product is in trial mode. Some features may be not available.
    /// </summary>
    Trial = 0,

    /// <summary>
    /// The trial period has elapsed. No product features available.
    /// </summary>
    TrialExpired = 1,

    /// <summary>
    /// The product has been activated. All product license support applies.
    /// </summary>
    Active = 2,

    /// <summary>
    /// A new activation for another machine has been performed.
    /// No product license support applies.
    /// </summary>
    Swapped = 3,

    /// <summary>
    /// A activated license has been disabled by the TORNEVAN service server.
    /// No product license support applies.
    /// </summary>
    Disabled = 4,

    /// <summary>
    /// License activation for rent. No product license support applies after expired.
    /// </summary>
    RentalExpired = 5
  }
}
