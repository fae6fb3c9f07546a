/*
 * Three values that select which login item applies: the ID, the password, or both.
 */
using System.Windows.Forms;
using System.ServiceModel;

namespace OmniVest
{
    public enum enuLoginInfo { enuDalrizaID, enuPassword, enuBoth }
}
