/*
 * Supplies a fixed catalogue of mock clinical coded entries as domain coded_data objects, all
 * under the READ2 scheme, each with a code value and a readable term. The private make helper
 * fills each record and leaves AssignedDate at null. The All property builds the whole list anew
 * on every read and returns it as an array. Another mock, coded_data_list.ForPatient, takes
 * entries from this array by position and stamps their dates, so the order here decides which
 * entries each mock patient receives.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.domain.mock
{
  /// <summary>
  /// The class shares its name with the domain type it produces, so every reference to the produced
  /// type is fully qualified; inside this namespace a bare coded_data would resolve to this mock
  /// class.
  /// </summary>
  public class coded_data
  {
    /// <summary>
    /// Single scheme string used by every entry below, so changing it here relabels the whole
    /// catalogue at once.
    /// </summary>
    const string READ2 = "READ2";

    /// <summary>
    /// Copies the four arguments straight onto a new domain object with no checks; every call in
    /// this file passes null for AssignedDate, leaving dates to be set by whoever consumes the
    /// list.
    /// </summary>
    static calvovio.library.domain.coded_data make(string Value, string Scheme, string Term, DateTime? AssignedDate)
    {
      return new calvovio.library.domain.coded_data() { CodeValue = Value, CodeScheme = Scheme, CodeTerm = Term, AssignedDate = AssignedDate };
    }

    /// <summary>
    /// The getter calls make afresh each time, so each read returns new objects, and a caller that
    /// writes AssignedDate on an item does not alter what the next caller of All sees.
    /// </summary>
    public static calvovio.library.domain.coded_data[] All
    {
      get
      {
        // Codes are case-sensitive here: pairs such as 44p3. and 44P3., or BBj9. and BBJ9., carry
        // different terms, so any lookup by CodeValue has to keep case intact to tell them apart.
        return new List<calvovio.library.domain.coded_data>()
    {

make("112..", READ2, "Brief history taken", null),
make("13wC.", READ2, "Main spoken language Tswana", null),
make("13Y7.", READ2, "Alzheimer's dis society member", null),
make("1V3F.", READ2, "Cleans needles with bleach", null),
make("23B5.", READ2, "O/E - cavernous breathing", null),
make("25QZ.", READ2, "O/E - rectal examination NOS", null),
make("2G...", READ2, "Examination of the extremities", null),
make("36154", READ2, "Colposcopy abnormal", null),
make("425Z.", READ2, "Haematocrit - PCV - NOS", null),
make("43WA.", READ2, "Helico pylori antibody level", null),
make("43WM.", READ2, "Chlamydia group antibody level", null),
make("43y0.", READ2, "Ara h 2 IgE level", null),
make("43Z21", READ2, "Prostate specific antigen abnormal", null),
make("44lf.", READ2, "Mercury/creatinine ratio", null),
make("44lp.", READ2, "Amylase/creatinine ratio", null),
make("44lX.", READ2, "Urine coproporphy/creatinine ratio", null),
make("44p3.", READ2, "Cardiac troponin negative", null),
make("44P3.", READ2, "Serum cholesterol raised", null),
make("44t9.", READ2, "Bld (WBC)) scr met leukodystr", null),
make("477..", READ2, "Faeces: foreign constituents", null),
make("4C51.", READ2, "Bone marrow: no foreign cells", null),
make("4C52.", READ2, "Bone marrow: lymphocytes", null),
make("4C53.", READ2, "Bone marrow: myeloma cells", null),
make("4C54.", READ2, "Bone marrow: tumour cells", null),
make("4C5..", READ2, "Bone marrow: foreign cells", null),
make("62J2.", READ2, "Rubella screen offered", null),
make("62J3.", READ2, "Rubella screen not wanted", null),
make("62J4.", READ2, "Rubella screen wanted", null),
make("62J5.", READ2, "Rubella screen - blood sent", null),
make("62J6.", READ2, "Rubella status not known", null),
make("62J..", READ2, "Rubella screen", null),
make("62JZ.", READ2, "Rubella screen NOS", null),
make("70244", READ2, "Intracranial destruction of trigeminal nerve (V))", null),
make("70351", READ2, "Extirpation of lesion of meninges of skull clivus", null),
make("7035.", READ2, "Other extirpation of lesion of meninges of brain", null),
make("771B1", READ2, "End colostomy", null),
make("771B2", READ2, "Refashioning of colostomy", null),
make("7A0Cz", READ2, "Operations major systemic pulmonary collateral arteries NOS", null),
make("7A151", READ2, "Emergency bypass of segment of thoracic aorta by anastomosis of aorta to aorta NEC", null),
make("7B134", READ2, "Revision of ureteric anastomosis", null),
make("7B135", READ2, "Transureteroureterostomy", null),
make("7H672", READ2, "Excision of branchial cyst", null),
make("7H673", READ2, "Closure of branchial fistula", null),
make("7H674", READ2, "Excision soft tiss lesion NEC", null),
make("7H675", READ2, "Debridement of soft tissue NEC", null),
make("7N0AC", READ2, "[SO]Lateral plantar nerve", null),
make("8D81.", READ2, "Facial non-surgical prosthesis", null),
make("8H4N.", READ2, "Referral to paediatric cardiologist", null),
make("8H5K.", READ2, "Referral to upper gastrointestinal surgeon", null),
make("8H7o.", READ2, "Fast track referral", null),
make("8H8A.", READ2, "Follow-up 7-11 months", null),
make("8HKO.", READ2, "Gynaecological D.V. requested", null),
make("8M1..", READ2, "Reversal sterilisation request", null),
make("9177.", READ2, "Pat. marital status ? correct", null),
make("918H.", READ2, "Primary carer", null),
make("918i.", READ2, "Relative is informal carer", null),
make("918J0", READ2, "Home tel num of informal carer", null),
make("918J.", READ2, "Carer - home telephone number", null),
make("9454.", READ2, "Ask for hosp death disch lett.", null),
make("9E33.", READ2, "MOD F/MED/1-fee paid", null),
make("9E62.", READ2, "Insurance medical-travel canc", null),
make("9EF3.", READ2, "Racing drivers med - fee paid", null),
make("9i60.", READ2, "Black and Asian - ethnic category 2001 census", null),
make("9ko..", READ2, "Current smoker annual review - enhanced services admin", null),
make("9m23.", READ2, "Cardiovascular disease risk assessment second letter", null),
make("A204.", READ2, "Secondary pneumonic plague", null),
make("A213.", READ2, "Oculoglandular tularaemia", null),
make("A260.", READ2, "Rat-bite spirillary fever", null),
make("A261.", READ2, "Rat-bite Streptobacillary fever", null),
make("B6252", READ2, "Letterer-Siwe disease of intrathoracic lymph nodes", null),
make("B627C", READ2, "Follicular non-Hodgkin's lymphoma", null),
make("B627D", READ2, "Diffuse non-Hodgkin's centroblastic lymphoma", null),
make("B62EA", READ2, "Primary cutaneous CD30-positive T-cell proliferations", null),
make("B64y1", READ2, "Prolymphocytic leukaemia", null),
make("BBj9.", READ2, "[M]Hodgkin's granuloma", null),
make("BBJ9.", READ2, "[M]Intramuscular lipoma", null),
make("C1021", READ2, "Diab.mell.+hyperosm.coma-adult", null),
make("C107z", READ2, "Diabetes mellitus NOS with peripheral circulatory disorder", null),
make("Zw022", READ2, "[Q] Green stick", null)


    }.ToArray();
    }
  }

  }
}
