/*
 * Row states: values 4 to 7 repeat 0 to 3 as structural variants, then Default.
 */
namespace LanvaRen
{
    public enum DataRowType 
    {
        Unchanged=0,
        New=1,
        Updated=2,
        Removed=3,
        UnchangedAndStructural=4,
        NewAndStructural=5,
        UpdatedAndStructural=6,
        RemovedAndStructural=7,
        Default=8
    }
}
