/*
 * Pairs a pay item number with its description as a plain mutable value. ToString joins the two,
 * so number "A1" with description "Pipe" displays as "A1, Pipe".
 */
namespace PlaceBlockGroupCore
{
    public class MiniPayItem
    {
        public string PayItemNumber { get; set; }
        public string PayItemDescription { get; set; }

        public MiniPayItem(string payItemNumber, string payItemDescription)
        {
            PayItemNumber = payItemNumber;
            PayItemDescription = payItemDescription;
        }

        public override string ToString()
        {
            return $"{PayItemNumber}, {PayItemDescription}";
        }
    }
}
