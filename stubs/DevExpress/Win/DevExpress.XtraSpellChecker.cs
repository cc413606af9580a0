// Stand-in for DevExpress.XtraSpellChecker (DevExpress WinForms): the dictionary type the settings hold.
namespace DevExpress.XtraSpellChecker
{
    public class SpellCheckerOpenOfficeDictionary { }
}
