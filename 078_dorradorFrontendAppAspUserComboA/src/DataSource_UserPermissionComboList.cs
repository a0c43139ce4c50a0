using dorrador.FrontendSystem.PopUpWindows;

using dorrador.Sys.Tools;

using dorrador.Sys.Data;

using dorrador.Sys.Main;

using dorrador.Sys.UI.Win;

using dorrador.Sys.UI.Win.Controls;

using dorrador.FrontendSystem.AspTools;

using System.Windows.Forms;


using dorrador.BusinessTasks.System.Statistic;



namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral

{
}
