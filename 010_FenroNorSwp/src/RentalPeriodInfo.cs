/*
 * Plain data holder: a count and two nullable dates, all public fields.
 */
namespace FenroNor.Swp {
    public class RentalPeriodInfo {
        public int Count;
        public System.DateTime? RentalStartDate;
        public System.DateTime? RentalEndDate;
    }
}
