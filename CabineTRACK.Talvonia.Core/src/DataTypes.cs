/*
 * Declares an empty public DataTypes class with no fields, methods or behavior.
 */
using RenleTro.CabineTRACK.PRITAVIK.Comm.UI;
using RenleTro.Common.UserInterface;

namespace CabineTRACK.Talvonia.Core
{
    public class DataTypes
    {
    }
}
