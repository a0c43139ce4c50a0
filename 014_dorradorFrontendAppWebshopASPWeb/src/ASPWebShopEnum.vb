''' <summary>
''' The enums are nested in this class, so code outside it names them through the class, as in
''' ASPWebShopEnum.wfEnumActionType.
''' </summary>
Public Class ASPWebShopEnum

    ''' <summary>
    ''' Entity codes do not overlap across the entity enums. This enum uses 0–60 and 1000–5015,
    ''' product uses 100–150, list 201–250, B2B login 302–361 and 30101–30115, subgroups 400–403,
    ''' search page 500–550 and main 601–613. A new value placed inside another enum's range could
    ''' no longer be told apart by number alone.
    ''' </summary>
    Public Enum wfEnumWebEntity
        ''' <summary>
        ''' No is 0, the value every field or variable of this type holds until code assigns it; no
        ''' alias in this enum shares 0, so 0 always prints as wfWebEntityNo.
        ''' </summary>
        wfWebEntityNo = 0
        ''' <summary>
        ''' Codes 1 to 55 follow one another with no gap. A number v in that span therefore has a
        ''' name exactly when 1 &lt;= v &lt;= 55.
        ''' </summary>
        wfWebEntityHome = 1
        wfWebEntityShoppingCart = 2
        ''' <summary>
        ''' AGB has a different number in each enum: 3 here, 1002 as wfShopPropertiesTextAGB, 4 as
        ''' wfImageTypeAGB, 2 as wfEnumActionType.wfActionAGB and 1 as wfMemoTypeAGB. No single
        ''' offset turns an entity code into its text, image, action or memo code.
        ''' </summary>
        wfWebEntityAGB = 3
        wfWebEntityProductgroups = 4
        wfWebEntityLogo = 5
        wfWebEntityNews = 6
        wfWebEntityContact = 7
        wfWebEntityLink = 8
        wfWebEntityLanguages = 9
        wfWebEntityHotTopic = 10
        ''' <summary>
        ''' Bild1 to Bild5 are 11–15 and Bild6 to Bild10 are 20–24, so the ten do not form one run.
        ''' For example, Bild1 + 5 gives 16, which is AvailableQuantity, not Bild6.
        ''' </summary>
        wfWebEntityBild1 = 11
        wfWebEntityBild2 = 12
        wfWebEntityBild3 = 13
        wfWebEntityBild4 = 14
        wfWebEntityBild5 = 15
        ''' <summary>
        ''' AvailableQuantity, YesNo and Duration are 16, 17 and 18, in the same order as 113–115 in
        ''' wfEnumWebEntityProduct. wfEnumQuantityAvailableMode orders them Quantity 0, Duration 1,
        ''' YesNo 2, so taking 17 - 16 = 1 there lands on Duration, not YesNo.
        ''' </summary>
        wfWebEntityAvailableQuantity = 16
        wfWebEntityAvailableYesNo = 17
        wfWebEntityAvailableDuration = 18
        ''' <summary>
        ''' Feedback at 19 sits between the availability codes and Bild6, which is why the second
        ''' run of pictures starts at 20 rather than 19.
        ''' </summary>
        wfWebEntityFeedback = 19
        wfWebEntityBild6 = 20
        wfWebEntityBild7 = 21
        wfWebEntityBild8 = 22
        wfWebEntityBild9 = 23
        wfWebEntityBild10 = 24
        wfWebEntityHelp = 25
        wfWebEntityInfo = 26
        wfWebEntityShowDetail = 27
        wfWebEntityJobs = 28
        wfWebEntityMess = 29
        wfWebEntityPress = 30
        ''' <summary>
        ''' SearchPage is 31 here, 30 as wfEnumActionType.wfActionSearchPage and 1051 as
        ''' wfShopPropertiesTextSearchPage, while the search page's own fields have codes from 500.
        ''' The same page therefore carries unrelated numbers in each enum.
        ''' </summary>
        wfWebEntitySearchPage = 31
        ''' <summary>
        ''' Link1 to Link9 are 32–40, so LinkN is 31 + N (Link9 = 40). Plain Link at 8 is not part
        ''' of that run, and a Link10 at 41 would collide with CountryChange.
        ''' </summary>
        wfWebEntityLink1 = 32
        wfWebEntityLink2 = 33
        wfWebEntityLink3 = 34
        wfWebEntityLink4 = 35
        wfWebEntityLink5 = 36
        wfWebEntityLink6 = 37
        wfWebEntityLink7 = 38
        wfWebEntityLink8 = 39
        wfWebEntityLink9 = 40
        wfWebEntityCountryChange = 41
        ''' <summary>
        ''' LanguagesHorizontal is 42, far from Languages at 9. Code that handles both has to name
        ''' each one; neither can be reached from the other by an offset.
        ''' </summary>
        wfWebEntityLanguagesHorizontal = 42
        ''' <summary>
        ''' The Part codes run from 43 to 52 without a gap. SearchAlways is 3 above Search (45 → 48)
        ''' and CatalogsAlways is 3 above Catalogs (46 → 49). The three separators are 47, 51 and
        ''' 52.
        ''' </summary>
        wfWebEntityPartLogin = 43
        wfWebEntityPartChangeB2BMode = 44
        wfWebEntityPartSearch = 45
        wfWebEntityPartCatalogs = 46
        wfWebEntityPartSeparator = 47
        wfWebEntityPartSearchAlways = 48
        wfWebEntityPartCatalogsAlways = 49
        wfWebEntityPartReports = 50
        wfWebEntityPartSeparatorWhenSearch = 51
        wfWebEntityPartSeparatorWhenChangeB2B = 52
        wfWebEntityWRR = 53
        wfWebEntityCartInfoProductCombo = 54
        wfWebEntityCartInfoSum = 55
        ''' <summary>
        ''' MaxValue is 60 while the highest plain code is 55, so 56–59 have no member.
        ''' </summary>
        wfWebEntityMaxValue = 60
        ''' <summary>
        ''' Each block below is given by its base and its Max member, which are 15 apart, so a block
        ''' spans 16 codes. Extern covers 1000–1015, SpecialProducts 2000–2015, and so on up to
        ''' 5015. Only the two ends have names, so a value such as 1003 is valid for this type but
        ''' ToString gives the number, not a name.
        ''' </summary>
        wfWebEntityExtern = 1000
        ''' <summary>
        ''' A value belongs to the Extern block when Extern &lt;= v &lt;= MaxExternValue. Its
        ''' position inside the block is v minus Extern, so 1003 is at offset 3, the fourth of
        ''' sixteen codes.
        ''' </summary>
        wfWebEntityMaxExternValue = 1015
        wfWebEntitySpecialProducts = 2000
        ''' <summary>
        ''' The blocks start 1000 apart but each uses only 16 codes. Values such as 1016–1999 or
        ''' 2016–2999 fall between blocks and belong to none of them.
        ''' </summary>
        wfWebEntityMaxSpecialProductsValue = 2015
        wfWebEntitySpecialCatalog = 3000
        ''' <summary>
        ''' The base name is singular (SpecialCatalog, SpecialForm) while the Max name is plural
        ''' (MaxSpecialCatalogsValue, MaxSpecialFormsValue), so a text search for one spelling
        ''' misses the other.
        ''' </summary>
        wfWebEntityMaxSpecialCatalogsValue = 3015
        wfWebEntitySpecialForm = 4000
        wfWebEntityMaxSpecialFormsValue = 4015
        wfWebEntitySpecialBlockTexts = 5000
        ''' <summary>
        ''' MaxSpecialBlockTextsValue at 5015 is the largest value in this enum, so every named
        ''' wfEnumWebEntity value lies between 0 and 5015.
        ''' </summary>
        wfWebEntityMaxSpecialBlockTextsValue = 5015
        ' The ranges under the names the link list uses: Para the external sites, Product the
        ' special products, Products the special catalogs, Form the forms, BlockText the block texts.
        wfWebEntityPara1 = wfWebEntityExtern
        ''' <summary>
        ''' Para1 and Para16 are defined through Extern and MaxExternValue, so they follow those
        ''' ends if the block is renumbered. Para2 to Para15 have no member. Because 1000 has two
        ''' names, ToString on it may return Extern or Para1.
        ''' </summary>
        wfWebEntityPara16 = wfWebEntityMaxExternValue
        wfWebEntityProduct1 = wfWebEntitySpecialProducts
        ''' <summary>
        ''' Product1 here is 2000, from the SpecialProducts block. It is not related to
        ''' wfEnumWebEntityProduct, whose codes are 100–150.
        ''' </summary>
        wfWebEntityProduct16 = wfWebEntityMaxSpecialProductsValue
        wfWebEntityProducts1 = wfWebEntitySpecialCatalog
        ''' <summary>
        ''' Products1 (with s) starts the SpecialCatalog block at 3000, and Product1 (without s)
        ''' starts SpecialProducts at 2000. The names differ by one letter but the values are 1000
        ''' apart.
        ''' </summary>
        wfWebEntityProducts16 = wfWebEntityMaxSpecialCatalogsValue
        wfWebEntityForm1 = wfWebEntitySpecialForm
        wfWebEntityForm16 = wfWebEntityMaxSpecialFormsValue
        wfWebEntityBlockText1 = wfWebEntitySpecialBlockTexts
        ''' <summary>
        ''' BlockText16 is 5015 and BlockText1 is 5000, matching the last block's two named ends.
        ''' </summary>
        wfWebEntityBlockText16 = wfWebEntityMaxSpecialBlockTextsValue
    End Enum

    ''' <summary>
    ''' Main codes are 601–603 and then 611–613. wfEnumDetailPart fills 604–606 with its own literal
    ''' numbers, and 607–610 have no name in either enum.
    ''' </summary>
    Public Enum wfEnumWebEntityMain
        wfWebEntityMainHeader = 601
        wfWebEntityMainLinkList = 602
        wfWebEntityMainDetail = 603
        ''' <summary>
        ''' AdditionalPart1 and AdditionalPart2 are 611 and 612, so their last digit matches their
        ''' number. Search, declared after them, takes 613.
        ''' </summary>
        wfWebEntityMainAdditionalPart1 = 611
        wfWebEntityMainAdditionalPart2 = 612
        wfWebEntityMainSearch = 613
    End Enum

    ''' <summary>
    ''' Product codes run 100–131, with Attribute alone at 150, so 132–149 have no member.
    ''' </summary>
    Public Enum wfEnumWebEntityProduct
        ''' <summary>
        ''' A product-detail code and the list code for the same field differ by no fixed amount.
        ''' Description is 100 here and 203 in wfEnumWebEntityList, while ProductNumber is 105 here
        ''' and 201 there.
        ''' </summary>
        wfWebEntityProductDescription = 100
        wfWebEntityProductDescriptionLong = 101
        wfWebEntityProductPriceEachUnit = 102
        wfWebEntityProductDocuments = 103
        wfWebEntityProductOrderButton = 104
        wfWebEntityProductProductNumber = 105
        wfWebEntityProductPriceUnit = 106
        ''' <summary>
        ''' ScaledPrices and ScaledPricesAll (107, 108) have their PriceUnit forms at 123 and 124.
        ''' The list enum repeats this pattern with 222/223 and 226/227.
        ''' </summary>
        wfWebEntityProductScaledPrices = 107
        wfWebEntityProductScaledPricesAll = 108
        wfWebEntityProductDescriptionLongEdit = 109
        wfWebEntityProductCrossSelling = 110
        wfWebEntityProductAdditionalText = 111
        wfWebEntityProductPriceEachUnitAlternate = 112
        wfWebEntityProductAvailableQuantity = 113
        wfWebEntityProductAvailableYesNo = 114
        wfWebEntityProductAvailableDuration = 115
        wfWebEntityProductTaxClass = 116
        wfWebEntityProductManufacturer = 117
        ''' <summary>
        ''' VariantsCombo is 118 here and 216 in the list enum. The list enum also has a
        ''' WithoutVariantPrices form (221), which this enum lacks.
        ''' </summary>
        wfWebEntityProductVariantsCombo = 118
        wfWebEntityProductDetailRefresh = 119
        wfWebEntityProductAdditionalTextLong = 120
        ''' <summary>
        ''' Name1 and Name2 are 121 and 122, and in the list enum 224 and 225.
        ''' </summary>
        wfWebEntityProductName1 = 121
        wfWebEntityProductName2 = 122
        wfWebEntityProductScaledPricesPriceUnit = 123
        wfWebEntityProductScaledPricesPriceUnitAll = 124
        wfWebEntityProductPriceSimpleEachUnit = 125
        wfWebEntityProductDimensionText = 126
        wfWebEntityProductManufacturerNumber = 127
        ''' <summary>
        ''' OrderField and OrderProductList (128, 129) have no counterpart in wfEnumWebEntityList. A
        ''' cast of either number to the list type gives a value with no name.
        ''' </summary>
        wfWebEntityProductOrderField = 128
        wfWebEntityProductOrderProductList = 129
        wfWebEntityProductAdditionalText2 = 130
        wfWebEntityProductComponentSetList = 131
        ''' <summary>
        ''' Attribute is 150 here, 250 in the list enum and 550 as the search page's
        ''' DirectAttributes. Each stands alone at the top of its enum's range.
        ''' </summary>
        wfWebEntityProductAttribute = 150
    End Enum

    Public Enum wfEnumWebEntityList
        ''' <summary>
        ''' The list codes start at 201, not 200, so 200 has no name in any enum shown here.
        ''' </summary>
        wfWebEntityListProductNumber = 201
        wfWebEntityListImage = 202
        wfWebEntityListDescription = 203
        wfWebEntityListPrice = 204
        wfWebEntityListOrderButton = 205
        wfWebEntityListDetailButton = 206
        wfWebEntityListDescriptionValue = 207
        wfWebEntityListAvailableQuantity = 208
        wfWebEntityListPriceAlternate = 209
        ''' <summary>
        ''' ProductNumberDetail, ImageDetail and DescriptionDetail are each 9 above their plain
        ''' forms (201 → 210, 202 → 211, 203 → 212). The offset holds only for these three.
        ''' </summary>
        wfWebEntityListProductNumberDetail = 210
        wfWebEntityListImageDetail = 211
        wfWebEntityListDescriptionDetail = 212
        wfWebEntityListDescriptionLong = 213
        wfWebEntityListTaxClass = 214
        wfWebEntityListManufacturer = 215
        wfWebEntityListVariantsCombo = 216
        ''' <summary>
        ''' Codes 217–221 are the WithoutVariantPrices forms of AvailableQuantity, Price,
        ''' OrderButton, PriceAlternate and VariantsCombo. The plain forms are 208, 204, 205, 209
        ''' and 216, so no fixed offset links a code to its WithoutVariantPrices form.
        ''' </summary>
        wfWebEntityListAvailableQuantityWithoutVariantPrices = 217
        wfWebEntityListPriceWithoutVariantPrices = 218
        wfWebEntityListOrderButtonWithoutVariantPrices = 219
        wfWebEntityListPriceAlternateWithoutVariantPrices = 220
        wfWebEntityListVariantsComboWithoutVariantPrices = 221
        ''' <summary>
        ''' ScaledPrices 222 and ScaledPricesAll 223 are followed three codes later by their
        ''' PriceUnit forms at 226 and 227, with Name1 and Name2 in between.
        ''' </summary>
        wfWebEntityListScaledPrices = 222
        wfWebEntityListScaledPricesAll = 223
        wfWebEntityListName1 = 224
        wfWebEntityListName2 = 225
        wfWebEntityListScaledPricesPriceUnit = 226
        wfWebEntityListScaledPricesPriceUnitAll = 227
        wfWebEntityListPriceUnit = 228
        wfWebEntityListPriceSimple = 229
        ''' <summary>
        ''' 230 has no member, and Attribute stands apart at 250.
        ''' </summary>
        wfWebEntityListDimensionText = 231
        wfWebEntityListAdditionalText = 232
        wfWebEntityListManufacturerNumber = 233
        wfWebEntityListAttribute = 250
    End Enum

    ''' <summary>
    ''' The product list's placeholders under the names the list renderer uses: the cells that the
    ''' shop configuration writes as wfEnumWebEntityList.
    ''' </summary>
    Public Enum wfEnumTextShopTypes
        ''' <summary>
        ''' Every member is defined through a wfEnumWebEntityList member, so renumbering the list
        ''' moves this enum with it. The 33 members map one to one onto the list's 33, and CType
        ''' between the two types keeps the number, e.g. wfTextBasket becomes
        ''' wfWebEntityListOrderButton at 205.
        ''' </summary>
        wfTextProductNumber = wfEnumWebEntityList.wfWebEntityListProductNumber
        wfTextImage = wfEnumWebEntityList.wfWebEntityListImage
        ''' <summary>
        ''' wfTextProductNameDetail is 203 (list Description), while wfTextProductNameDetailLink is
        ''' 212 (list DescriptionDetail). Names here do not follow the list names, so only the value
        ''' shows which cell is meant.
        ''' </summary>
        wfTextProductNameDetail = wfEnumWebEntityList.wfWebEntityListDescription
        wfTextProductPrice = wfEnumWebEntityList.wfWebEntityListPrice
        wfTextBasket = wfEnumWebEntityList.wfWebEntityListOrderButton
        wfTextProductDetail = wfEnumWebEntityList.wfWebEntityListDetailButton
        wfTextGroupIntern = wfEnumWebEntityList.wfWebEntityListDescriptionValue
        wfTextQuantityAvailable = wfEnumWebEntityList.wfWebEntityListAvailableQuantity
        wfTextProductPriceAlternateCurrency = wfEnumWebEntityList.wfWebEntityListPriceAlternate
        ''' <summary>
        ''' wfTextProductSearch is 210, the list's ProductNumberDetail. It is not a search-page
        ''' code; those lie at 500–550.
        ''' </summary>
        wfTextProductSearch = wfEnumWebEntityList.wfWebEntityListProductNumberDetail
        wfTextImageDetail = wfEnumWebEntityList.wfWebEntityListImageDetail
        wfTextProductNameDetailLink = wfEnumWebEntityList.wfWebEntityListDescriptionDetail
        wfTextDescriptionLong = wfEnumWebEntityList.wfWebEntityListDescriptionLong
        wfTextTaxClass = wfEnumWebEntityList.wfWebEntityListTaxClass
        wfTextManufacturer = wfEnumWebEntityList.wfWebEntityListManufacturer
        wfTextVariants = wfEnumWebEntityList.wfWebEntityListVariantsCombo
        ''' <summary>
        ''' The five members from here to wfTextVariantDetail take the list's WithoutVariantPrices
        ''' codes 217–221, in the same order.
        ''' </summary>
        wfTextQuantityAvailableDetail = wfEnumWebEntityList.wfWebEntityListAvailableQuantityWithoutVariantPrices
        wfTextProductPriceDetail = wfEnumWebEntityList.wfWebEntityListPriceWithoutVariantPrices
        wfTextPurchaseInfo = wfEnumWebEntityList.wfWebEntityListOrderButtonWithoutVariantPrices
        wfTextProductPriceSWE = wfEnumWebEntityList.wfWebEntityListPriceAlternateWithoutVariantPrices
        wfTextVariantDetail = wfEnumWebEntityList.wfWebEntityListVariantsComboWithoutVariantPrices
        wfTextScaledPrices = wfEnumWebEntityList.wfWebEntityListScaledPrices
        wfTextScaledPricesAdmin = wfEnumWebEntityList.wfWebEntityListScaledPricesAll
        wfTextProductName1 = wfEnumWebEntityList.wfWebEntityListName1
        wfTextProductName2 = wfEnumWebEntityList.wfWebEntityListName2
        wfTextScaledPricesSWE = wfEnumWebEntityList.wfWebEntityListScaledPricesPriceUnit
        wfTextScaledPricesAdminSWE = wfEnumWebEntityList.wfWebEntityListScaledPricesPriceUnitAll
        ''' <summary>
        ''' wfTextPricesDetail is 228, the list's PriceUnit. It is unrelated to the list's Detail
        ''' codes 210–212.
        ''' </summary>
        wfTextPricesDetail = wfEnumWebEntityList.wfWebEntityListPriceUnit
        wfTextProductSimplePrice = wfEnumWebEntityList.wfWebEntityListPriceSimple
        wfTextDimension = wfEnumWebEntityList.wfWebEntityListDimensionText
        wfTextAdditionalInfo = wfEnumWebEntityList.wfWebEntityListAdditionalText
        wfTextManufacturerNumber = wfEnumWebEntityList.wfWebEntityListManufacturerNumber
        wfTextAttribute = wfEnumWebEntityList.wfWebEntityListAttribute
    End Enum

    ''' <summary>
    ''' The main layout's placeholders under the names the page table uses (wfEnumWebEntityMain);
    ''' the cart ID, the count of products and the country change follow its detail part.
    ''' </summary>
    Public Enum wfEnumDetailPart
        ''' <summary>
        ''' Six members take their values from wfEnumWebEntityMain and follow it if it is
        ''' renumbered. The three literal ones in between would share a number with any Main member
        ''' later given 604, 605 or 606.
        ''' </summary>
        wfDetailPartHeader = wfEnumWebEntityMain.wfWebEntityMainHeader
        wfDetailPartLinkList = wfEnumWebEntityMain.wfWebEntityMainLinkList
        wfDetailPartDetail = wfEnumWebEntityMain.wfWebEntityMainDetail
        ''' <summary>
        ''' CType(604, wfEnumWebEntityMain) gives a value with no name, because Main has no 604.
        ''' Only this enum names 604–606.
        ''' </summary>
        wfDetailPartCartID = 604
        wfDetailPartcountProducts = 605
        wfDetailPartChangeCountry = 606
        ''' <summary>
        ''' Add1Begin and Add2Begin are 611 and 612, the same numbers as Main's AdditionalPart1 and
        ''' AdditionalPart2.
        ''' </summary>
        wfDetailPartAdd1Begin = wfEnumWebEntityMain.wfWebEntityMainAdditionalPart1
        wfDetailPartAdd2Begin = wfEnumWebEntityMain.wfWebEntityMainAdditionalPart2
        wfDetailPartSearch = wfEnumWebEntityMain.wfWebEntityMainSearch
    End Enum

    ''' <summary>
    ''' The sub-group list's placeholders under the names its renderer uses (wfEnumWebEntitySubGroups).
    ''' </summary>
    Public Enum wfEnumProductProperties
        ''' <summary>
        ''' These members refer to wfEnumWebEntitySubGroups, which is declared further down the
        ''' class. Visual Basic resolves constant references regardless of declaration order, so the
        ''' values come out as 400–403 (Maindesc 400, AllImages 402).
        ''' </summary>
        wfProdMaindesc = wfEnumWebEntitySubGroups.wfWebEntitySubGroupsDesc
        wfProdImage = wfEnumWebEntitySubGroups.wfWebEntitySubGroupsImage
        wfProdAllImages = wfEnumWebEntitySubGroups.wfWebEntitySubGroupsImageAll
        wfProdCatalogdesc = wfEnumWebEntitySubGroups.wfWebEntitySubGroupsCatalogDesc
    End Enum

    ''' <summary>
    ''' Search-page codes are 500–503, then 510–514, then 550. The values 504–509 and 515–549 have
    ''' no member.
    ''' </summary>
    Public Enum wfEnumWebEntitySearchPage
        wfWebEntitySearchPageButton = 500
        wfWebEntitySearchPageFieldAll = 501
        ''' <summary>
        ''' SubGroupsYes (502) and SubGroupsNo (503) are two separate codes, not a true/false pair
        ''' held in one value.
        ''' </summary>
        wfWebEntitySearchPageSubGroupsYes = 502
        wfWebEntitySearchPageSubGroupsNo = 503
        ''' <summary>
        ''' The Direct codes start at 510. Each List variant follows its plain form by 1: group 511
        ''' → 512, manufacturer 513 → 514.
        ''' </summary>
        wfWebEntitySearchPageDirectProductNumber = 510
        wfWebEntitySearchPageDirectProductGroup = 511
        wfWebEntitySearchPageDirectProductGroupList = 512
        wfWebEntitySearchPageDirectProductManufacturer = 513
        wfWebEntitySearchPageDirectProductManufacturerList = 514
        wfWebEntitySearchPageDirectAttributes = 550
    End Enum

    ''' <summary>
    ''' The search page's placeholders under the names the search renderer uses (wfEnumWebEntitySearchPage).
    ''' </summary>
    Public Enum wfWebShopIdentificationCode
        ''' <summary>
        ''' The ten members map one to one onto the search-page members, so CType between the two
        ''' types keeps the number. For example, wfStandardTagSearchButton is 500.
        ''' </summary>
        wfStandardTagSearchButton = wfEnumWebEntitySearchPage.wfWebEntitySearchPageButton
        wfStandardTagSearchInput = wfEnumWebEntitySearchPage.wfWebEntitySearchPageFieldAll
        ''' <summary>
        ''' wfStandardTagSearchSubGroups takes SubGroupsYes (502) and
        ''' wfStandardTagSearchSubGroupsDefault takes SubGroupsNo (503).
        ''' </summary>
        wfStandardTagSearchSubGroups = wfEnumWebEntitySearchPage.wfWebEntitySearchPageSubGroupsYes
        wfStandardTagSearchSubGroupsDefault = wfEnumWebEntitySearchPage.wfWebEntitySearchPageSubGroupsNo
        ''' <summary>
        ''' OrderNumber maps to DirectProductNumber (510) and Catalog to DirectProductGroup (511).
        ''' The name changes between the two enums while the value stays the same.
        ''' </summary>
        wfStandardTagSearchOrderNumber = wfEnumWebEntitySearchPage.wfWebEntitySearchPageDirectProductNumber
        wfStandardTagSearchCatalog = wfEnumWebEntitySearchPage.wfWebEntitySearchPageDirectProductGroup
        wfStandardTagSearchCatalogList = wfEnumWebEntitySearchPage.wfWebEntitySearchPageDirectProductGroupList
        wfStandardTagSearchManufacturer = wfEnumWebEntitySearchPage.wfWebEntitySearchPageDirectProductManufacturer
        wfStandardTagSearchManufacturerList = wfEnumWebEntitySearchPage.wfWebEntitySearchPageDirectProductManufacturerList
        wfStandardTagSearchAttribute = wfEnumWebEntitySearchPage.wfWebEntitySearchPageDirectAttributes
    End Enum

    Public Enum wfEnumWebEntityB2BLogin
        ''' <summary>
        ''' The input codes are declared before 302 but are the largest values here. Declaration
        ''' order does not affect the numbers.
        ''' </summary>
        wfWebEntityB2BLoginInputCode1 = 30101
        ''' <summary>
        ''' InputCodeN is 30100 + N, so InputCode7 is 30107. The fifteen codes are contiguous, and a
        ''' sixteenth would be 30116.
        ''' </summary>
        wfWebEntityB2BLoginInputCode2 = 30102
        wfWebEntityB2BLoginInputCode3 = 30103
        wfWebEntityB2BLoginInputCode4 = 30104
        wfWebEntityB2BLoginInputCode5 = 30105
        wfWebEntityB2BLoginInputCode6 = 30106
        wfWebEntityB2BLoginInputCode7 = 30107
        wfWebEntityB2BLoginInputCode8 = 30108
        wfWebEntityB2BLoginInputCode9 = 30109
        wfWebEntityB2BLoginInputCode10 = 30110
        wfWebEntityB2BLoginInputCode11 = 30111
        wfWebEntityB2BLoginInputCode12 = 30112
        wfWebEntityB2BLoginInputCode13 = 30113
        wfWebEntityB2BLoginInputCode14 = 30114
        wfWebEntityB2BLoginInputCode15 = 30115
        ''' <summary>
        ''' The login block starts at 302. wfEnumShopProperties also uses 302
        ''' (CreditCardCheckNumberOptional), so the number alone does not say which enum a value
        ''' came from.
        ''' </summary>
        wfWebEntityB2BLoginSubmitButton = 302
        wfWebEntityB2BLoginErrorText = 303
        wfWebEntityB2BLoginLogo = 304
        wfWebEntityB2BLoginCustomer = 305
        wfWebEntityB2BLoginPWD = 306
        ''' <summary>
        ''' PWDButton (307) closes the login block, and 308–349 have no member. The address codes
        ''' resume at 350.
        ''' </summary>
        wfWebEntityB2BPWDButton = 307
        ''' <summary>
        ''' The address codes 350–361 run without a gap. CreateReadOnly at 360 sits between EMail
        ''' (359) and Phone (361).
        ''' </summary>
        wfWebEntityB2BAddressTitle = 350
        wfWebEntityB2BAddressName1 = 351
        wfWebEntityB2BAddressName2 = 352
        wfWebEntityB2BAddressStreet = 353
        wfWebEntityB2BAddressStreet2 = 354
        wfWebEntityB2BAddressCountry = 355
        wfWebEntityB2BAddressPostalcode = 356
        wfWebEntityB2BAddressCity = 357
        wfWebEntityB2BAddressFax = 358
        wfWebEntityB2BAddressEMail = 359
        wfWebEntityB2BAddressCreateReadOnly = 360
        wfWebEntityB2BAddressPhone = 361
    End Enum

    Public Enum wfEnumWebEntitySubGroups
        ''' <summary>
        ''' The sub-group codes 400–403 are also used through wfEnumProductProperties.
        ''' wfEnumShopProperties uses 400–403 for other settings (wfShopTableBorder is 400).
        ''' </summary>
        wfWebEntitySubGroupsDesc = 400
        wfWebEntitySubGroupsImage = 401
        wfWebEntitySubGroupsImageAll = 402
        wfWebEntitySubGroupsCatalogDesc = 403
    End Enum

    ''' <summary>
    ''' The six actions are 1–6, and every alias below shares one of those numbers. ToString on 2
    ''' may therefore return HotTopic, wfActionHotTopic or Top.
    ''' </summary>
    Public Enum wfEnumStartActionType
        wfStartActionNews = 1
        wfStartActionHotTopic = 2
        wfStartActionImage = 3
        wfStartActionAddress = 4
        wfStartActionExternal = 5
        wfStartActionSubGroups = 6
        ' The names the start page uses (the contact memo is the address start; hot jobs an
        ' external site).
        wfActionNews = wfStartActionNews
        ''' <summary>
        ''' The wfAction names also exist in wfEnumActionType with other values. HotTopic is 2 here
        ''' but 8 there, News is 1 here and 4 there, and Contact is 4 here and 5 there. Moving a
        ''' value between the two types by number lands on a different action.
        ''' </summary>
        wfActionHotTopic = wfStartActionHotTopic
        wfActionImage = wfStartActionImage
        wfActionContact = wfStartActionAddress
        wfStartActionTop = wfStartActionHotTopic
        wfStartActionContact = wfStartActionAddress
        ''' <summary>
        ''' HotJobs and External share 5, so a Select Case on 5 cannot tell them apart.
        ''' </summary>
        wfStartActionHotJobs = wfStartActionExternal
    End Enum

    Public Enum wfEnumMemoType
        wfMemoTypeAGB = 1
        ''' <summary>
        ''' Values 2, 5, 6 and 17–20999 have no member.
        ''' </summary>
        wfMemoTypeNews = 3
        wfMemoTypeContact = 4
        ''' <summary>
        ''' From MailFooter (7) to WRR (16) the memo codes run without a gap.
        ''' </summary>
        wfMemoTypeMailFooter = 7
        wfMemoTypePWDMessage = 8
        wfMemoTypeFeedback = 9
        ''' <summary>
        ''' Help, Info, Jobs, Mess and Press are memos 10–14 here but 25, 26, 28, 29 and 30 in
        ''' wfEnumWebEntity. The two enums cannot be converted into each other by an offset.
        ''' </summary>
        wfMemoTypeHelp = 10
        wfMemoTypeInfo = 11
        wfMemoTypeJobs = 12
        wfMemoTypeMess = 13
        wfMemoTypePress = 14
        wfMemoTypeThanks = 15
        wfMemoTypeWRR = 16
        ''' <summary>
        ''' MessageText has the same number as wfShopPropertiesTextErrNoAGB (21000), the lowest of
        ''' the message texts in wfEnumShopProperties.
        ''' </summary>
        wfMemoTypeMessageText = 21000
    End Enum

    ''' <summary>
    ''' Like wfEnumStartActionType, wfEnumMemoType, wfEnumImageType, wfEnumEntityType and
    ''' wfEnumWebEntityMain, this enum has no member with value 0. A variable of this type that was
    ''' never assigned therefore holds a value with no name.
    ''' </summary>
    Public Enum wfEnumAfterOrderMode
        ''' <summary>
        ''' Only 1 and 2 have names. CType from any other integer still succeeds and yields a value
        ''' that matches neither.
        ''' </summary>
        wfAfterOrderModeCart = 1
        wfAfterOrderModeGroup = 2
    End Enum

    Public Enum wfEnumQuantityAvailableMode
        wfQuantityAvailableSimpleQuantity = -1
        ''' <summary>
        ''' Quantity is 0, so a field of this type that was never set reads as Quantity.
        ''' SimpleQuantity sits below it at -1.
        ''' </summary>
        wfQuantityAvailableQuantity = 0
        wfQuantityAvailableDuration = 1
        wfQuantityAvailableYesNo = 2
        ' The names the product list and detail use.
        wfQuantityAvailableAll = wfQuantityAvailableSimpleQuantity
        ''' <summary>
        ''' The values run from -1 to 2 without a gap. Classic shares 2 with YesNo and
        ''' WithProcurementTimeQuantity shares 1 with Duration, so Case branches on an alias and on
        ''' its base test the same number.
        ''' </summary>
        wfQuantityAvailableClassic = wfQuantityAvailableYesNo
        wfQuantityAvailableWithProcurementTimeQuantity = wfQuantityAvailableDuration
    End Enum

    ''' <summary>
    ''' The members fall into bands: settings -5 to 104, texts 1000–1068, block bases 2000–8000, tax
    ''' classes at 20000, messages 21000–21031, further settings 300–407 and further texts
    ''' 22000–22040. Many later names alias earlier ones, so one number often has several names.
    ''' </summary>
    Public Enum wfEnumShopProperties
        ''' <summary>
        ''' The settings from -5 to -1 are negative and the numbered settings start at 1, so no
        ''' member has the value 0.
        ''' </summary>
        wfShopPropertiesShowCRLF = -5
        ''' <summary>
        ''' The negative settings run from -5 to -1 without a gap.
        ''' </summary>
        wfShopPropertiesUserASPName = -4
        wfShopPropertiesUserStyle = -3
        wfShopPropertiesUseUserStyle = -2
        wfShopPropertiesShowBorder = -1
        wfShopPropertiesContactMail = 1
        wfShopPropertiesLinkAddress = 2
        wfShopPropertiesPriceListID = 3
        wfShopPropertiesShippingText = 4
        wfShopPropertiesShippingPrice = 5
        wfShopPropertiesTemplate = 6
        wfShopPropertiesHomeAddress = 7
        wfShopPropertiesTemplateProduct = 8
        wfShopPropertiesEMailShopOwner = 9
        wfShopPropertiesSearchEnabled = 10
        wfShopPropertiesStatusEnabled = 11
        ''' <summary>
        ''' ShippingPrice1 and ShippingPrice2 are 12 and 13, while ShippingPrice3 and ShippingPrice4
        ''' are 87 and 88. The limits follow the same split: 14–16, then 85 and 86.
        ''' </summary>
        wfShopPropertiesShippingPrice1 = 12
        wfShopPropertiesShippingPrice2 = 13
        wfShopPropertiesShippingLimit = 14
        wfShopPropertiesShippingLimit1 = 15
        wfShopPropertiesShippingLimit2 = 16
        wfShopPropertiesB2BLogin = 17
        ''' <summary>
        ''' 18 has no member, because B2BLogin is 17 and B2BLoginTemplate is 19.
        ''' </summary>
        wfShopPropertiesB2BLoginTemplate = 19
        wfShopPropertiesProductCatalog = 20
        wfShopPropertiesShowCatalog = 21
        wfShopPropertiesAfterOrder = 22
        wfShopPropertiesProductListSpaceLine = 23
        wfShopPropertiesQuantityAvailable = 24
        wfShopPropertiesReportsInLinklistEnabled = 25
        wfShopPropertiesSingleNavigationTable = 26
        wfShopPropertiesRowsPage = 27
        wfShopPropertiesNavAlign = 28
        wfShopPropertiesNavShow = 29
        ''' <summary>
        ''' QuantityAvail and its In and Out forms are 30–32. They are separate from
        ''' QuantityAvailable (24).
        ''' </summary>
        wfShopPropertiesQuantityAvail = 30
        wfShopPropertiesQuantityAvailIn = 31
        wfShopPropertiesQuantityAvailOut = 32
        wfShopPropertiesNavLayoutEnabled = 33
        wfShopPropertiesListLayoutEnabled = 34
        wfShopPropertiesPriceAlternate = 35
        wfShopPropertiesChangeTax = 36
        wfShopPropertiesRestrictOrder = 37
        wfShopPropertiesOrderType = 38
        ''' <summary>
        ''' LinkAddress1 to LinkAddress9 are 39–47, so LinkAddressN is 38 + N. Plain LinkAddress is
        ''' 2. The text links follow a different rule: TextLink1–9 are 1052 + N.
        ''' </summary>
        wfShopPropertiesLinkAddress1 = 39
        wfShopPropertiesLinkAddress2 = 40
        wfShopPropertiesLinkAddress3 = 41
        wfShopPropertiesLinkAddress4 = 42
        wfShopPropertiesLinkAddress5 = 43
        wfShopPropertiesLinkAddress6 = 44
        wfShopPropertiesLinkAddress7 = 45
        wfShopPropertiesLinkAddress8 = 46
        wfShopPropertiesLinkAddress9 = 47
        wfShopPropertiesShowLinklist = 48
        wfShopPropertiesSSLDefault = 49
        wfShopPropertiesCompleteEMail = 50
        wfShopPropertiesSortList = 51
        wfShopPropertiesAffility = 52
        ''' <summary>
        ''' AutoCreateB2BLogin (53) is also reached through the alias CreateB2BLogin further down.
        ''' </summary>
        wfShopPropertiesAutoCreateB2BLogin = 53    '23.11.2005 Autoregistrierung von B2BLogins erlauben
        wfShopPropertiesEMailMandetory = 54
        wfShopPropertiesMailWithLink = 55
        ''' <summary>
        ''' The image sizes come in pairs, height on the even number and width on the next odd one:
        ''' list 56/57, detail 58/59, catalog 60/61. The document-list pair at 368/369 follows the
        ''' same pattern.
        ''' </summary>
        wfShopPropertiesListImageHeight = 56
        wfShopPropertiesListImageWidth = 57
        wfShopPropertiesDetailImageHeight = 58
        wfShopPropertiesDetailImageWidth = 59
        wfShopPropertiesCatalogImageHeight = 60
        wfShopPropertiesCatalogImageWidth = 61
        wfShopPropertiesShowSearchEngine = 62
        wfShopPropertiesCreateContact = 63
        wfShopPropertiesCreateContactType = 64
        wfShopPropertiesCreateContactTopic = 65
        wfShopPropertiesCreateContactResult = 66    '09.08.2007
        wfShopPropertiesShippingNet = 67
        wfShopPropertiesSSLDisallowed = 68
        wfShopPropertiesSpecialMainLayout = 69
        wfShopPropertiesShowB2BKatalogs = 70
        wfShopPropertiesShowWRR = 71
        ''' <summary>
        ''' EMailFrom (72) is also reached as MailRecipientFrom. The shop owner's address is 9,
        ''' which also goes by MailRecipient and wfCEMail.
        ''' </summary>
        wfShopPropertiesEMailFrom = 72
        wfShopPropertiesCartHideAGB = 73    '27.03.2010 AGB im Warenkorb anzeigen unterdrücken
        wfShopPropertiesPWDMailHTML = 74
        wfShopPropertiesHideB2C = 75
        wfShopPropertiesCheckCheckSum = 76
        wfShopPropertiesPaymentWithPrice = 77
        wfShopPropertiesShowDeliveryAddresses = 78
        wfShopPropertiesDeliveryDate = 79
        wfShopPropertiesDeliveryDateAddDays = 80
        ''' <summary>
        ''' The order-field settings are OrderField 81, PosFieldName 82, Condition 83, CheckInput 84
        ''' and, after the shipping members, ConditionCustomer at 90.
        ''' </summary>
        wfShopPropertiesOrderField = 81
        wfShopPropertiesOrderFieldPosFieldName = 82
        wfShopPropertiesOrderFieldCondition = 83
        wfShopPropertiesOrderFieldCheckInput = 84
        wfShopPropertiesShippingLimit3 = 85
        wfShopPropertiesShippingLimit4 = 86
        wfShopPropertiesShippingPrice3 = 87
        wfShopPropertiesShippingPrice4 = 88
        wfShopPropertiesShippingCalculationType = 89
        wfShopPropertiesOrderFieldConditionCustomer = 90
        wfShopPropertiesPhoneMandetory = 91
        wfShopPropertiesMinOrderSum = 92
        ''' <summary>
        ''' The PayPal settings are 93 and 94 and the IPayment settings are 95–97. Each of the five
        ''' also has a shorter alias below.
        ''' </summary>
        wfShopPropertiesPayPalEMail = 93
        wfShopPropertiesPayPalCurrency = 94
        wfShopPropertiesIPaymentAccountID = 95
        wfShopPropertiesIPaymentUserID = 96
        wfShopPropertiesIPaymentPwdID = 97
        wfShopPropertiesOrderTypePayment = 98
        wfShopPropertiesMainAlign = 99
        wfShopPropertiesMainWidth = 100
        wfShopPropertiesBlockTextCellpadding = 101
        wfShopPropertiesUseRoutingPath = 102
        wfShopPropertiesCartUseNoBorder = 103
        ''' <summary>
        ''' CartName (104) is the highest of the numbered settings, and wfProperty104 is a second
        ''' name for it.
        ''' </summary>
        wfShopPropertiesCartName = 104

        ''' <summary>
        ''' From here the text members start at 1000; 1022, 1023 and 1031 have no member.
        ''' </summary>
        wfShopPropertiesTextBasket = 1000
        wfShopPropertiesTextHome = 1001
        wfShopPropertiesTextAGB = 1002
        wfShopPropertiesTextNews = 1003
        wfShopPropertiesTextContact = 1004
        wfShopPropertiesTextService = 1005
        wfShopPropertiesTextInfo = 1006
        wfShopPropertiesTextHotTopic = 1007
        wfShopPropertiesTextLogo = 1008
        wfShopPropertiesTextOrderButton = 1009
        wfShopPropertiesTextDetailButton = 1010
        wfShopPropertiesTextOrderDetailButton = 1011
        wfShopPropertiesTextSearchButton = 1012
        wfShopPropertiesTextB2BLoginButton = 1013
        wfShopPropertiesTextB2BLogoffButton = 1014
        wfShopPropertiesTextCartAGB = 1015
        wfShopPropertiesTextQuantityAvailableNow = 1016
        wfShopPropertiesTextQuantityAvailableDelay = 1017
        wfShopPropertiesTextAvailableQuantity = 1018
        wfShopPropertiesTextAvailableQuantityNotification = 1019
        wfShopPropertiesTextAvailableQuantityNo = 1020
        wfShopPropertiesTextAvailableQuantityNoNotification = 1021
        wfShopPropertiesTextLinklistGroups = 1024
        wfShopPropertiesTextLinklistReports = 1025
        wfShopPropertiesTextB2BGetPWD = 1026
        wfShopPropertiesTextFeedback = 1027
        wfShopPropertiesTextDetailAdditional1 = 1028
        wfShopPropertiesTextHelp = 1029
        wfShopPropertiesTextShopDescription = 1030
        ''' <summary>
        ''' The four Move buttons are 1032–1035 here and 56–59 as wfEnumImageType members.
        ''' </summary>
        wfShopPropertiesTextMoveFirstButton = 1032
        wfShopPropertiesTextMovePreviousButton = 1033
        wfShopPropertiesTextMoveNextButton = 1034
        wfShopPropertiesTextMoveLastButton = 1035
        wfShopPropertiesTextShowDetail = 1036
        wfShopPropertiesTextJobs = 1037
        wfShopPropertiesTextMess = 1038
        wfShopPropertiesTextPress = 1039
        wfShopPropertiesTextThanks = 1040
        ''' <summary>
        ''' Here TextBild1 to TextBild10 run straight through 1041–1050, unlike the split runs in
        ''' wfEnumWebEntity and wfEnumImageType.
        ''' </summary>
        wfShopPropertiesTextBild1 = 1041
        wfShopPropertiesTextBild2 = 1042
        wfShopPropertiesTextBild3 = 1043
        wfShopPropertiesTextBild4 = 1044
        wfShopPropertiesTextBild5 = 1045
        wfShopPropertiesTextBild6 = 1046
        wfShopPropertiesTextBild7 = 1047
        wfShopPropertiesTextBild8 = 1048
        wfShopPropertiesTextBild9 = 1049
        wfShopPropertiesTextBild10 = 1050
        wfShopPropertiesTextSearchPage = 1051
        wfShopPropertiesTextSearchPageButton = 1052
        wfShopPropertiesTextLink1 = 1053
        wfShopPropertiesTextLink2 = 1054
        wfShopPropertiesTextLink3 = 1055
        wfShopPropertiesTextLink4 = 1056
        wfShopPropertiesTextLink5 = 1057
        wfShopPropertiesTextLink6 = 1058
        wfShopPropertiesTextLink7 = 1059
        wfShopPropertiesTextLink8 = 1060
        wfShopPropertiesTextLink9 = 1061
        wfShopPropertiesTextB2BGetCreateReadOnly = 1062
        wfShopPropertiesTextDetailRefreshButton = 1063
        wfShopPropertiesTextChangeCountryButton = 1064
        wfShopPropertiesTextCartWRR = 1065
        wfShopPropertiesTextWRR = 1066
        wfShopPropertiesTextOrderFieldText = 1067
        ''' <summary>
        ''' TextDetailAdditional2 (1068) is the highest named text in the first range. TextLast at
        ''' 1999 leaves 1069–1999 without a name.
        ''' </summary>
        wfShopPropertiesTextDetailAdditional2 = 1068
        ''' <summary>
        ''' Apart from TextLast (1999), LevelDifference is the only member between 1068 and 3000.
        ''' </summary>
        wfShopPropertiesLevelDifference = 2000

        ''' <summary>
        ''' TextLanguage is 3000, the same number as wfImageTypeLanguage. It is also reached as
        ''' wfShopPropertiesTextCache.
        ''' </summary>
        wfShopPropertiesTextLanguage = 3000

        ''' <summary>
        ''' TextExtern is 4000 here, 1000 as wfWebEntityExtern and 5000 as wfImageTypeExtern. Each
        ''' enum places its external-site block at its own base.
        ''' </summary>
        wfShopPropertiesTextExtern = 4000

        wfShopPropertiesTextSpecialProducts = 5000

        wfShopPropertiesTextSpecialCatalog = 6000

        ''' <summary>
        ''' The text blocks 4000–8000 each have a single base name and, unlike wfEnumWebEntity, no
        ''' Max member marking their top.
        ''' </summary>
        wfShopPropertiesTextSpecialForm = 7000

        wfShopPropertiesTextSpecialBlockText = 8000

        wfShopPropertiesTextTaxClasses = 20000


        ''' <summary>
        ''' The message texts 21000–21031 run without a gap. ErrNoAGB is also reached as
        ''' wfShopPropAGBError.
        ''' </summary>
        wfShopPropertiesTextErrNoAGB = 21000
        wfShopPropertiesTextErrNoProducts = 21001
        wfShopPropertiesTextErrNoQuatity = 21002
        wfShopPropertiesTextHeaderShoppingCart = 21003
        wfShopPropertiesTextSinglePrice = 21004
        wfShopPropertiesTextCartHint = 21005
        wfShopPropertiesTextCartDelete = 21006
        wfShopPropertiesTextCartChange = 21007
        wfShopPropertiesTextCartSumme1 = 21008
        wfShopPropertiesTextCartSumme2 = 21009
        wfShopPropertiesTextCartButtonDeleteCart = 21010
        wfShopPropertiesTextCartButtonRecalc = 21011
        wfShopPropertiesTextCartButtonOrder = 21012
        wfShopPropertiesTextCartAcceptAGB = 21013
        wfShopPropertiesTextCartUseUstID = 21014
        wfShopPropertiesTextAddressErrPLZ = 21015
        wfShopPropertiesTextAddressErrCustomer = 21016
        wfShopPropertiesTextSearchFull = 21017
        wfShopPropertiesTextSearchSubgroups = 21018
        wfShopPropertiesTextErrAddressInputB2C = 21019
        wfShopPropertiesTextAddressInto = 21020
        wfShopPropertiesTextAddressIntoShipping = 21021
        wfShopPropertiesTextThanksInto = 21022
        wfShopPropertiesTextAddressReadAddress = 21023
        wfShopPropertiesTextAddressInto2 = 21024
        wfShopPropertiesTextCartAcceptWRR = 21025
        wfShopPropertiesTextErrNoWRR = 21026
        wfShopPropertiesTextCartTaxInkl = 21027
        wfShopPropertiesTextCartTaxZzgl = 21028
        wfShopPropertiesTextCartTaxMwst = 21029
        ''' <summary>
        ''' GetDouble (21030) is also named wfCmdGetDouble. It is a different number from the cart's
        ''' wfShoppingCartActionGetDouble (15).
        ''' </summary>
        wfShopPropertiesTextGetDouble = 21030
        wfShopPropertiesTextGetDoubleMsgText = 21031

        ''' <summary>
        ''' These six members mark the lower and upper ends of the three text ranges, and three of
        ''' them share values with other members. TextFirst equals TextBasket (1000), TextFirst2
        ''' equals TextExtern (4000) and TextFirst3 equals TextTaxClasses (20000). Because of the
        ''' shared values, Enum.ToString on 1000 may return either name.
        ''' </summary>
        wfShopPropertiesTextFirst = 1000
        ''' <summary>
        ''' A value is in the first text range when TextFirst &lt;= v &lt;= TextLast. For example,
        ''' 1068 passes and 2000 does not.
        ''' </summary>
        wfShopPropertiesTextLast = 1999
        wfShopPropertiesTextFirst2 = 4000
        ''' <summary>
        ''' The range 4000–6999 takes in TextExtern, TextSpecialProducts and TextSpecialCatalog.
        ''' TextLanguage (3000), TextSpecialForm (7000), TextSpecialBlockText (8000) and
        ''' LevelDifference (2000) lie in none of the three ranges.
        ''' </summary>
        wfShopPropertiesTextLast2 = 6999
        wfShopPropertiesTextFirst3 = 20000
        ''' <summary>
        ''' The range 20000–100000 takes in TextTaxClasses and the message texts 21000–21031.
        ''' </summary>
        wfShopPropertiesTextLast3 = 100000
        ' The names the callers use for the properties above.
        CompleteEMail = wfShopPropertiesCompleteEMail
        ''' <summary>
        ''' Each name from here to wfTPostalCodeWrong is a second name for a member above and adds
        ''' no number. Enum.GetNames lists these names and Enum.Parse accepts them, but ToString on
        ''' the number may return either name.
        ''' </summary>
        IPaymentAccountID = wfShopPropertiesIPaymentAccountID
        IPaymentUserID = wfShopPropertiesIPaymentUserID
        ''' <summary>
        ''' IPaymentPwd takes IPaymentPwdID (97); the alias drops the ID suffix.
        ''' </summary>
        IPaymentPwd = wfShopPropertiesIPaymentPwdID
        MinOrderSum = wfShopPropertiesMinOrderSum
        PriceListID = wfShopPropertiesPriceListID
        ShipmentLimit = wfShopPropertiesShippingLimit
        ShipmentLimit1 = wfShopPropertiesShippingLimit1
        ShipmentLimit2 = wfShopPropertiesShippingLimit2
        ShipmentLimit3 = wfShopPropertiesShippingLimit3
        ShipmentLimit4 = wfShopPropertiesShippingLimit4
        ShipmentPrice = wfShopPropertiesShippingPrice
        ShipmentPrice1 = wfShopPropertiesShippingPrice1
        ShipmentPrice2 = wfShopPropertiesShippingPrice2
        ShipmentPrice3 = wfShopPropertiesShippingPrice3
        ShipmentPrice4 = wfShopPropertiesShippingPrice4
        ShippingCalculationType = wfShopPropertiesShippingCalculationType
        ShopChangeTax = wfShopPropertiesChangeTax
        ShopCreateContact = wfShopPropertiesCreateContact
        ShopEMailMandetory = wfShopPropertiesEMailMandetory
        ShopOrderType = wfShopPropertiesOrderType
        ShopOrderTypePayment = wfShopPropertiesOrderTypePayment
        ShopPayPalCurrency = wfShopPropertiesPayPalCurrency
        ShopPayPalEMail = wfShopPropertiesPayPalEMail
        ShopPhoneMandetory = wfShopPropertiesPhoneMandetory
        ShopUseRoutingPath = wfShopPropertiesUseRoutingPath
        ''' <summary>
        ''' wfOrderType and ShopOrderType both stand for OrderType (38), so three names share 38.
        ''' </summary>
        wfOrderType = wfShopPropertiesOrderType
        wfShopChangeTax = wfShopPropertiesChangeTax
        AffilityID = wfShopPropertiesAffility
        CreateB2BLogin = wfShopPropertiesAutoCreateB2BLogin
        MailRecipient = wfShopPropertiesEMailShopOwner
        MailRecipientFrom = wfShopPropertiesEMailFrom
        ShipmentsNetprices = wfShopPropertiesShippingNet
        ShippingDesc = wfShopPropertiesShippingText
        ShopAlternateCurrency = wfShopPropertiesPriceAlternate
        ShopContactResult = wfShopPropertiesCreateContactResult
        ShopContactType = wfShopPropertiesCreateContactType
        ''' <summary>
        ''' ShopDescription takes 1030, which lies inside the first text range. A TextFirst–TextLast
        ''' check therefore treats it as a text.
        ''' </summary>
        ShopDescription = wfShopPropertiesTextShopDescription
        ''' <summary>
        ''' The Border0–4 aliases map to 14, 15, 16, 85 and 86, so they cannot be reached by adding
        ''' to Border0. For example, Border0 + 3 gives 17, which is B2BLogin, not Border3 (85).
        ''' </summary>
        lClientShippingCostsBorder0 = wfShopPropertiesShippingLimit
        lClientShippingCostsBorder1 = wfShopPropertiesShippingLimit1
        lClientShippingCostsBorder2 = wfShopPropertiesShippingLimit2
        lClientShippingCostsBorder3 = wfShopPropertiesShippingLimit3
        lClientShippingCostsBorder4 = wfShopPropertiesShippingLimit4
        lClientShippingCostsNet = wfShopPropertiesShippingNet
        ''' <summary>
        ''' The Price0–4 aliases are 5, 12, 13, 87 and 88. Like the borders, they have no common
        ''' step.
        ''' </summary>
        lClientShippingCostsPrice0 = wfShopPropertiesShippingPrice
        lClientShippingCostsPrice1 = wfShopPropertiesShippingPrice1
        lClientShippingCostsPrice2 = wfShopPropertiesShippingPrice2
        lClientShippingCostsPrice3 = wfShopPropertiesShippingPrice3
        lClientShippingCostsPrice4 = wfShopPropertiesShippingPrice4
        ''' <summary>
        ''' ShippingCalculationType (89) has three names: the base, the short alias and
        ''' lClientShippingCostsType.
        ''' </summary>
        lClientShippingCostsType = wfShopPropertiesShippingCalculationType
        wfAddressEMailMust = wfShopPropertiesEMailMandetory
        wfAddressPhoneMust = wfShopPropertiesPhoneMandetory
        ''' <summary>
        ''' wfCmdLoadAddress takes 21023 (TextAddressReadAddress). The cart enum's LoadAddress
        ''' action is 5, an unrelated value.
        ''' </summary>
        wfCmdGetDouble = wfShopPropertiesTextGetDouble
        wfCmdLoadAddress = wfShopPropertiesTextAddressReadAddress
        wfEnumCurrencyAlternate = wfShopPropertiesPriceAlternate
        wfEnumPriceListID = wfShopPropertiesPriceListID
        wfHDLAddress = wfShopPropertiesTextAddressInto
        wfHDLDelivery = wfShopPropertiesTextAddressIntoShipping
        ''' <summary>
        ''' PriceListID (3) also goes by PriceListID, wfEnumPriceListID and wfPriceList, so four
        ''' names share 3.
        ''' </summary>
        wfPriceList = wfShopPropertiesPriceListID
        wfProdB2BCustomerCatalogs = wfShopPropertiesShowB2BKatalogs
        wfProdImageHeightCatalog = wfShopPropertiesCatalogImageHeight
        wfProdImageWidthCatalog = wfShopPropertiesCatalogImageWidth
        wfPropInMailWithLinkToShopDetailsView = wfShopPropertiesMailWithLink
        ''' <summary>
        ''' The names wfProperty104, wfProperty21003, wfProperty22 and wfProperty77 each state the
        ''' number of the member they alias.
        ''' </summary>
        wfProperty104 = wfShopPropertiesCartName
        wfProperty21003 = wfShopPropertiesTextHeaderShoppingCart
        wfProperty22 = wfShopPropertiesAfterOrder
        wfProperty77 = wfShopPropertiesPaymentWithPrice
        ''' <summary>
        ''' wfShopAGBOK is 21013 (TextCartAcceptAGB) and wfShopWRROK is 21025 (TextCartAcceptWRR),
        ''' both message texts.
        ''' </summary>
        wfShopAGBOK = wfShopPropertiesTextCartAcceptAGB
        wfShopDetailOrderHeadingThanks = wfShopPropertiesTextThanksInto
        wfShopLabelButtonCartOrder = wfShopPropertiesTextCartButtonOrder
        wfShopLabelButtonCartRefresh = wfShopPropertiesTextCartButtonRecalc
        wfShopMinGoodsPrice = wfShopPropertiesMinOrderSum
        wfShopPropAGBError = wfShopPropertiesTextErrNoAGB
        wfShopPropNoProductError = wfShopPropertiesTextErrNoProducts
        wfShopPropertiesCheckInputOrderField = wfShopPropertiesOrderFieldCheckInput
        wfShopPropertiesConditionCheckOrderField = wfShopPropertiesOrderFieldCondition
        wfShopPropertiesConditionCheckOrderFieldCustomer = wfShopPropertiesOrderFieldConditionCustomer
        wfShopPropertiesDeliveryDateDefault = wfShopPropertiesDeliveryDateAddDays
        wfShopPropertiesHideAGB = wfShopPropertiesCartHideAGB
        wfShopPropertiesInternalNameOrderField = wfShopPropertiesOrderFieldPosFieldName
        wfShopPropertiesMainLayoutAlign = wfShopPropertiesMainAlign
        wfShopPropertiesMainLayoutWidth = wfShopPropertiesMainWidth
        ''' <summary>
        ''' PaymentWithPrice (77) has three names: the base, wfProperty77 and this one.
        ''' </summary>
        wfShopPropertiesPaymentMustAddedToCartPrice = wfShopPropertiesPaymentWithPrice
        wfShopPropertiesProductListNavLine = wfShopPropertiesNavShow
        wfShopPropertiesProductListNavLineAlign = wfShopPropertiesNavAlign
        ''' <summary>
        ''' ProductListPageSize takes RowsPage (27). It is not the same as wfShopPropertiesPageRows,
        ''' which is 382.
        ''' </summary>
        wfShopPropertiesProductListPageSize = wfShopPropertiesRowsPage
        wfShopPropertiesProductListSeparatorLine = wfShopPropertiesProductListSpaceLine
        wfShopPropertiesQuantityAvailableIn = wfShopPropertiesQuantityAvailIn
        wfShopPropertiesQuantityAvailableOut = wfShopPropertiesQuantityAvailOut
        wfShopPropertiesQuantityAvailableRestrictOrder = wfShopPropertiesRestrictOrder
        ''' <summary>
        ''' SSLDisabled takes SSLDisallowed (68), a different setting from UseSSLDefault, which
        ''' takes SSLDefault (49).
        ''' </summary>
        wfShopPropertiesSSLDisabled = wfShopPropertiesSSLDisallowed
        wfShopPropertiesShowDeliveryAddress = wfShopPropertiesShowDeliveryAddresses
        wfShopPropertiesShowDeliveryDate = wfShopPropertiesDeliveryDate
        wfShopPropertiesShowOrderField = wfShopPropertiesOrderField
        wfShopPropertiesShowSearch = wfShopPropertiesSearchEnabled
        wfShopPropertiesShowStatusButton = wfShopPropertiesStatusEnabled
        wfShopPropertiesSpecialLayout = wfShopPropertiesSpecialMainLayout
        wfShopPropertiesTextBlockCellpadding = wfShopPropertiesBlockTextCellpadding
        wfShopPropertiesUseSSLDefault = wfShopPropertiesSSLDefault
        wfShopPropertiesUseTemplateForCartNoBorder = wfShopPropertiesCartUseNoBorder
        wfShopWRR = wfShopPropertiesShowWRR
        wfShopWRROK = wfShopPropertiesTextCartAcceptWRR
        wfTNoCustomer = wfShopPropertiesTextAddressErrCustomer
        wfTPostalCodeWrong = wfShopPropertiesTextAddressErrPLZ
        ' The settings the callers read that the list above lacks: untranslated from 300, texts
        ' (translated, as 20000-100000 are) from 22000.
        AutoChangeBorder = 300
        Basket = 301
        CreditCardCheckNumberOptional = 302
        OrderHistoryAllowEdit = 303
        PurOrdHistoryDeliverAddressQuery = 304
        ''' <summary>
        ''' ShopMetaTags takes ShowSearchEngine (62) and pdfViaEmail takes MailWithLink (55), which
        ''' leaves 305 and 306 without a member.
        ''' </summary>
        ShopMetaTags = wfShopPropertiesShowSearchEngine
        pdfViaEmail = wfShopPropertiesMailWithLink
        wfAddressChangeToOrder = 307
        wfAffilinetNr = 308
        ''' <summary>
        ''' wfCEMail takes EMailShopOwner (9), leaving 309 without a member. wfEMail at 310 is a
        ''' separate setting.
        ''' </summary>
        wfCEMail = wfShopPropertiesEMailShopOwner
        wfEMail = 310
        wfEnableDeliveryGroup = 311
        wfEnableDeliveryLeadtime = 312
        wfEnumDebugBorder = 313
        wfEnumExternalFolder = 314
        wfMailAttachments = 315
        wfMailMode = 316
        wfMailPreview = 317
        wfObtainCustomers = 318
        wfOrderFieldKey = 319
        wfOrderTypeExternalDebit = 320
        wfPROPERTY_MASK_READONLY = 321
        wfPROPERTY_VERIFYING_REQUIRED = 322
        wfPayment = 323
        wfPaymentConditions = 324
        wfProdWshowsubgroups = 325
        wfPropActivateCountrySelect = 326
        wfPropActivateMultiCurrency = 327
        wfPropBookmarkSettings = 328
        ''' <summary>
        ''' wfPropBorderAlign (329) and wfPropBorderAlignment (330) are two distinct settings
        ''' despite their near-identical names.
        ''' </summary>
        wfPropBorderAlign = 329
        wfPropBorderAlignment = 330
        wfPropCheckSSL = 331
        wfPropCheckUSTid = 332
        wfPropCompany = 333
        wfPropContentAllowed = 334
        wfPropCustomDataBase = 335
        wfPropOrderFieldCustomerRestrictionFilter = 336
        wfPropOrderFieldProductRestrictionFilter = 337
        wfPropRefresh = 338
        wfPropSearchPage = 339
        wfPropShowArticleImageInMail = 340
        wfPropShowClientDeliveryDateInMail = 341
        wfPropShowOrderFieldInMail = 342
        wfPropTagsAuto = 343
        wfPropWebshopDefaultGroupID = 344
        wfPropcboCustomerCategory = 345
        wfPropcboLanguages = 346
        wfPropertyShopFeedBackMailAdress = 347
        wfPropertyShopShowFooter = 348
        wfRecipientEmail = 349
        wfRecipientEmailAdd = 350
        wfShipmentConditionProductID = 351
        wfShipping = 352
        wfShopAGB = 353
        wfShopAGBTemplate = 354
        wfShopEditCustomer = 355
        wfShopPropAGBPopup = 356
        wfShopPropButtonGetLoginPWD = 357
        wfShopPropOrderPosID = 358
        wfShopPropOrderPosIDIsMaxOrderField = 359
        wfShopPropPopupItemMaxOrder = 360
        wfShopPropPopupItemMaxOrderExceptCustomers = 361
        wfShopPropPopupItemMaxOrderExceptProducts = 362
        wfShopPropStockCheck = 363
        wfShopPropWithdrawalRules = 364
        wfShopPropertiesAfterOrderState = 365
        wfShopPropertiesCustomerCatalog = 366
        wfShopPropertiesCustomersOnlyViaB2BServer = 367
        ''' <summary>
        ''' The document-list image height and width are 368 and 369, beside the list, detail and
        ''' catalog pairs at 56–61.
        ''' </summary>
        wfShopPropertiesDocumentListImageHeight = 368
        wfShopPropertiesDocumentListImageWidth = 369
        wfShopPropertiesHideWRRCheck = 370
        wfShopPropertiesHierarchieLevelTypeStart = 371
        ''' <summary>
        ''' IDLinkList takes LinkAddress (2) and IDLinkList1 takes LinkAddress1 (39), leaving 372
        ''' and 373 without a member.
        ''' </summary>
        wfShopPropertiesIDLinkList = wfShopPropertiesLinkAddress
        wfShopPropertiesIDLinkList1 = wfShopPropertiesLinkAddress1
        wfShopPropertiesIDLogo = 374
        wfShopPropertiesLoginMode = 375
        wfShopPropertiesModulation = 376
        wfShopPropertiesNameOrderField = 377
        wfShopPropertiesNameSuffix = 378
        wfShopPropertiesNavigationLayout = 379
        wfShopPropertiesNoLinkList = 380
        wfShopPropertiesOrderTypeRelated = 381
        ''' <summary>
        ''' PageRows (382) is a different number from RowsPage (27) and its alias
        ''' ProductListPageSize.
        ''' </summary>
        wfShopPropertiesPageRows = 382
        wfShopPropertiesProductHierarchieMethod = 383
        wfShopPropertiesProductListOrderBy = 384
        wfShopPropertiesQuantityAvailableUserDef = 385
        wfShopPropertiesQuantityAvailableWithProcurementTimeLocationWithProcurementTime = 386
        wfShopPropertiesQuantityAvailableWithProcurementTimePlanningType = 387
        wfShopPropertiesReusePaymentOptions = 388
        wfShopPropertiesSendMailAsHTML = 389
        wfShopPropertiesSenderMailMaterialOrders = 390
        wfShopPropertiesShopHTMLLink1 = 391
        wfShopPropertiesShopRootURL = 392
        wfShopPropertiesShopStartURL = 393
        wfShopPropertiesShowSearchButton = 394
        wfShopPropertiesSimpleModulation = 395
        wfShopPropertiesTableCell = 396
        wfShopPropertiesTemplates = 397
        wfShopShowButtonAGBWRR = 398
        wfShopShowButtonCARTACTION = 399
        ''' <summary>
        ''' wfShopTableBorder is 400, the same number as wfWebEntitySubGroupsDesc in another enum.
        ''' Casting between the two types lands on an unrelated member.
        ''' </summary>
        wfShopTableBorder = 400
        wfShopUseStockFromWebshopUser = 401
        wfTel = 402
        wfUseMailwesenSaveMail = 403
        wfWebShopCBoxEditEnabled = 404
        wfWebShopCBoxExcludeFromSplit = 405
        wfWebShopShowCBoxAttachments = 406
        wfWebShopShowCBoxPaymentType = 407
        ''' <summary>
        ''' The 22000 run has gaps at 22014, 22016, 22021 and 22023–22027. At those positions the
        ''' members alias older texts.
        ''' </summary>
        ShoppingCartHeaderDeliverFlagName = 22000
        wfCustomerNumberMust = 22001
        wfCustomerNumberNote = 22002
        wfPropChangeCountryText = 22003
        wfPropPriceUnitText = 22004
        wfPropWebShopTitle = 22005
        wfShopLabelButtonCartAction = 22006
        wfShopPropB2BCreateReadOnlyText = 22007
        wfShopPropB2BLoginText = 22008
        wfShopPropGTCText = 22009
        wfShopPropOrderPosIDUniqueError = 22010
        wfShopPropQuantity = 22011
        wfShopPropWithdrawalRulesError = 22012
        wfShopPropertiesButtonTextSearch = 22013
        ''' <summary>
        ''' IDBlockTextText1 takes 8000. Like TextCache (3000) and TextForm1 (7000), that value lies
        ''' in none of the three TextFirst–TextLast ranges.
        ''' </summary>
        wfShopPropertiesIDBlockTextText1 = wfShopPropertiesTextSpecialBlockText
        wfShopPropertiesQuantityAvailableText0Header = 22015
        wfShopPropertiesQuantityAvailableText1 = wfShopPropertiesTextAvailableQuantity
        wfShopPropertiesQuantityAvailableText1Header = 22017
        wfShopPropertiesTextAvailableWithProcurementTimeNoQuantity = 22018
        wfShopPropertiesTextAvailableWithProcurementTimeQuantity = 22019
        wfShopPropertiesTextBasketProductList = 22020
        wfShopPropertiesTextCache = wfShopPropertiesTextLanguage
        wfShopPropertiesTextDetail = 22022
        wfShopPropertiesTextForm1 = wfShopPropertiesTextSpecialForm
        wfShopPropertiesTextLinkList1 = wfShopPropertiesTextLink1
        ''' <summary>
        ''' TextPara1, TextProduct1 and TextProducts1 take 4000, 5000 and 6000, all inside the
        ''' second range (4000–6999).
        ''' </summary>
        wfShopPropertiesTextPara1 = wfShopPropertiesTextExtern
        wfShopPropertiesTextProduct1 = wfShopPropertiesTextSpecialProducts
        wfShopPropertiesTextProducts1 = wfShopPropertiesTextSpecialCatalog
        wfShopPropertiesTextQuantityAvailableMode = 22028
        wfShopPropertiesTextSearchResult = 22029
        wfShop_CartIniWRRTitle = 22030
        wfTAlreadyRegistered = 22031
        wfWebShopPaymentTextAfterSum = 22032
        wfWebShopShipmentText1 = 22033
        wfWebShopShipmentText2 = 22034
        wfWebShopShipmentText3 = 22035
        wfWebShopShoppingCartInfoText = 22036
        wfWebShopShoppingCartText = 22037
        wfWebShopSumshoppingCartText = 22038
        wfWebShopTaxTextAfterSum = 22039
        ''' <summary>
        ''' TotalSumText (22040) is the highest member of the 22000 run, and the whole run lies
        ''' inside TextFirst3–TextLast3.
        ''' </summary>
        wfWebShopTotalSumText = 22040
    End Enum

    Public Enum wfEnumActionType
        ''' <summary>
        ''' ActionCache (-100) and ActionTypeCache (-3) are separate values despite their similar
        ''' names. With None (-2) and Link (-1), all of them lie below Start.
        ''' </summary>
        wfActionCache = -100
        wfActionTypeCache = -3
        wfActionNone = -2
        wfActionLink = -1
        ''' <summary>
        ''' Members without an explicit value count up by one from the member before, so Products is
        ''' 1 and Extern is 17. Inserting a member above Extern renumbers every member after it up
        ''' to ShowDetail.
        ''' </summary>
        wfActionStart = 0
        wfActionProducts
        wfActionAGB
        wfActionShoppingCart
        wfActionNews
        wfActionContact
        wfActionService  ' Linklist
        wfActionInfo
        wfActionHotTopic
        wfActionProductDetails
        wfActionB2BLogin
        wfActionB2BLogoff
        ''' <summary>
        ''' Addin is 12 by counting up from Start, so it moves if a member is inserted anywhere
        ''' above it in the counted run.
        ''' </summary>
        wfActionAddin
        wfActionSendPWD
        wfActionFeedback
        wfActionSendFeedback
        wfActionHelp
        wfActionExtern
        ''' <summary>
        ''' Counting restarts at 25 here, so 18–24 are unused and Jobs through SearchPage are 26–30.
        ''' A member inserted between ShowDetail and SearchPage would push SearchPage to 31, the
        ''' same value as WRR, which Visual Basic allows.
        ''' </summary>
        wfActionShowDetail = 25
        wfActionJobs
        wfActionMess
        wfActionPress
        wfActionForm
        wfActionSearchPage
        ''' <summary>
        ''' WRR and Resellers have explicit values, so inserting a member earlier in the enum does
        ''' not move them; only the counted members shift.
        ''' </summary>
        wfActionWRR = 31
        wfActionResellers = 32
        ' The names the page parts use for the actions above.
        wfActionNewsDetail = wfActionNews
        wfActionProductList = wfActionProducts
        ''' <summary>
        ''' ProductDetail and Product both take ProductDetails (9), so three names share 9.
        ''' ProductList shares 1 with Products.
        ''' </summary>
        wfActionProductDetail = wfActionProductDetails
        wfActionProduct = wfActionProductDetails
    End Enum

    Public Enum wfEnumEntityType
        ''' <summary>
        ''' The entity types are 1–11 and then 50. wfEnumLayout and wfEnumShopPages name some of
        ''' them again, and CType between those types keeps the number.
        ''' </summary>
        wfEntityTypeHeader = 1
        wfEntityTypeLinkList = 2
        wfEntityTypeFooter = 3
        wfEntityTypeDetailProduct = 4
        wfEntityTypeDetailProductList = 5
        wfEntityTypeDetailB2BLogin = 6
        wfEntityTypeDetailB2BLogoff = 7
        wfEntityTypeDetailSubGroups = 8
        wfEntityTypeSearchPage = 9
        wfEntityTypeMainLayout = 10
        ' The formatting row of the search page's button (tdWebShopContent.Type).
        wfEntityTypeButton = 11
        ''' <summary>
        ''' AdditionalPart is 50 here, 500 as wfImageTypeAdditionalPartBackGround and 611 or 612 in
        ''' wfEnumWebEntityMain. The numbers differ in each enum.
        ''' </summary>
        wfEntityTypeAdditionalPart = 50
    End Enum

    Public Enum wfEnumShoppingCartActionRefresh
        ''' <summary>
        ''' The negative members, None (-2) and DoneOK (-1), lie below the page steps, which run
        ''' from 1 upward.
        ''' </summary>
        wfShoppingCartActionNone = -2        'after returning from product information...
        wfShoppingCartActionDoneOK = -1
        ''' <summary>
        ''' DoneError is 0, the default of an unassigned variable of this type. A field that was
        ''' never set therefore reads as DoneError, not None.
        ''' </summary>
        wfShoppingCartActionDoneError = 0
        wfShoppingCartActionRefresh = 1      'Change
        wfShoppingCartActionOrder = 2        'Order
        wfShoppingCartActionDelCart = 3      'Del Cart
        wfShoppingCartActionAdd = 4          'add from Productlist
        wfShoppingCartActionLoadAddress = 5  'customer Number -> Load address
        wfShoppingCartActionShipping = 6     'Load Shipping Page
        wfShoppingCartActionPayment = 7      'Load Payment Page
        wfShoppingCartActionFinal = 8        'Final Page
        wfShoppingCartActionThanks = 9       'Thanks Message
        wfShoppingCartActionShopError = 10   'return to BackURL
        wfShoppingCartActionPaymentAddin = 11
        wfShoppingCartActionPaymentError = 12
        wfShoppingCartActionRecalcChangeCountry = 13
        wfShoppingCartActionLoadAddressDelivery = 14
        wfShoppingCartActionGetDouble = 15
        wfShoppingCartActionPaymentReturnCart = 16
        ''' <summary>
        ''' RefreshCart (17) is a separate value from Refresh (1). wfShoppingCartOrderNextTime is a
        ''' second name for 17.
        ''' </summary>
        wfShoppingCartActionRefreshCart = 17
        ''' <summary>
        ''' Receiver takes Shipping's 6 instead of the next number, so 18 has no member and
        ''' OrderEdit continues at 19.
        ''' </summary>
        wfShoppingCartActionReceiver = wfShoppingCartActionShipping 'Delivery (receiver) address page
        wfShoppingCartActionOrderEdit = 19
        wfShoppingCartActionReceiverReturnCart = 20
        wfShoppingCartActionFinalReturnCart = 21
        ' The names the cart's steps and pages use for the actions above.
        wfShoppingCartActionBasket = wfShoppingCartActionDoneOK
        ''' <summary>
        ''' StartOrder shares -2 with None and Basket shares -1 with DoneOK, so these names add no
        ''' new states.
        ''' </summary>
        wfShoppingCartActionStartOrder = wfShoppingCartActionNone
        wfShoppingCartActionEnterAddress = wfShoppingCartActionOrder
        wfShoppingCartActionReadTmp = wfShoppingCartActionLoadAddress
        ''' <summary>
        ''' PrintPreview and AddressError both equal GetDouble (15). In a Select Case only the first
        ''' Case matching 15 runs, so the three cannot be told apart by value.
        ''' </summary>
        wfShoppingCartActionPrintPreview = wfShoppingCartActionGetDouble
        wfShoppingCartActionEnterDeliveryAddress = wfShoppingCartActionLoadAddressDelivery
        ''' <summary>
        ''' AddNewAddress aliases Receiver, which itself aliases Shipping, so three names resolve to
        ''' 6.
        ''' </summary>
        wfShoppingCartActionAddNewAddress = wfShoppingCartActionReceiver
        wfShoppingCartActionEnterPayment = wfShoppingCartActionPayment
        wfShoppingCartActionFinish = wfShoppingCartActionFinal
        wfShoppingCartActionGetPaymentAddin = wfShoppingCartActionPaymentAddin
        wfShoppingCartOrderNextTime = wfShoppingCartActionRefreshCart
        ''' <summary>
        ''' bReportErrorNotice and wfShoppingCartActionError both equal ShopError (10).
        ''' bPaymentFailureNotice equals PaymentError (12).
        ''' </summary>
        bReportErrorNotice = wfShoppingCartActionShopError
        bPaymentFailureNotice = wfShoppingCartActionPaymentError
        wfShoppingCartActionAddArt = wfShoppingCartActionAdd
        ''' <summary>
        ''' AddAddress and ReadTmp both equal LoadAddress (5).
        ''' </summary>
        wfShoppingCartActionAddAddress = wfShoppingCartActionLoadAddress
        wfShoppingCartActionAddressError = wfShoppingCartActionGetDouble
        wfShoppingCartActionAddAddressDelivery = wfShoppingCartActionLoadAddressDelivery
        wfShoppingCartActionError = wfShoppingCartActionShopError
        wfShoppingCartActionApplyCountry = wfShoppingCartActionRecalcChangeCountry
    End Enum

    ''' <summary>
    ''' Values 9, 38 and 39 have no member. The blocks from 3000 to 9000 are 1000 apart and, unlike
    ''' wfEnumWebEntity, have no Max member giving their upper end.
    ''' </summary>
    Public Enum wfEnumImageType
        wfImageTypeLogo = 1
        wfImageTypeBasket = 2
        wfImageTypeHome = 3
        wfImageTypeAGB = 4
        wfImageTypeBodyBackGround = 5
        wfImageTypeNews = 6
        wfImageTypeContact = 7
        wfImageTypeLink = 8
        ''' <summary>
        ''' BasketProductList and BasketProductDetail are 10 and 11, directly after the gap at 9.
        ''' </summary>
        wfImageTypeBasketProductList = 10
        wfImageTypeBasketProductDetail = 11
        wfImageTypeHotTopic = 12
        wfImageTypeAGBBackGround = 13
        wfImageTypeNewsBackGround = 14
        wfImageTypeNavigationBackGround = 15
        wfImageTypeDetail = 16
        wfImageTypeContactBackGround = 17
        wfImageTypeProductListBackGround = 18
        wfImageTypeProductDetailBackGround = 19
        wfImageTypeStart = 20
        wfImageTypeLinkListBackGround = 21
        wfImageTypeShoppingCartBackGround = 22
        ''' <summary>
        ''' The search, login and logoff buttons are 23–25.
        ''' </summary>
        wfImageTypeSearchButton = 23
        wfImageTypeB2BLoginButton = 24
        wfImageTypeB2BLogoffButton = 25
        ''' <summary>
        ''' Members with matching names carry different numbers in different enums. Bild1 is 11 in
        ''' wfEnumWebEntity, 26 here and 1041 as wfShopPropertiesTextBild1. Casting the integer from
        ''' one enum to another therefore lands on an unrelated member.
        ''' </summary>
        wfImageTypeBild1 = 26
        wfImageTypeBild2 = 27
        wfImageTypeBild3 = 28
        wfImageTypeBild4 = 29
        wfImageTypeBild5 = 30
        wfImageTypeB2BLoginBackGround = 31
        wfImageTypeCatalogAllImages = 32
        wfImageTypeCartAGB = 33
        wfImageTypeAvailableQuantity = 34
        wfImageTypeAvailableQuantityNotification = 35
        wfImageTypeAvailableQuantityNo = 36
        wfImageTypeAvailableQuantityNoNotification = 37
        wfImageTypeLinkListGroups = 40
        wfImageTypeLinkListReports = 41
        wfImageTypeB2BGetPWD = 42
        wfImageTypeB2BLoginLogo = 43
        wfImageTypeFeedback = 44
        wfImageTypeFeedbackBackGround = 45
        wfImageTypeProductDetailAdditional1 = 46
        wfImageTypeHelp = 47
        wfImageTypeInfo = 48
        ''' <summary>
        ''' Bild6 to Bild10 continue at 49, not 31, because 31–48 were already taken.
        ''' </summary>
        wfImageTypeBild6 = 49
        wfImageTypeBild7 = 50
        wfImageTypeBild8 = 51
        wfImageTypeBild9 = 52
        wfImageTypeBild10 = 53
        wfImageTypeHelpBackGround = 54
        wfImageTypeInfoBackGround = 55
        ''' <summary>
        ''' The Move buttons are 56–59 here and 1032–1035 as texts, so there is no common offset
        ''' with wfEnumShopProperties.
        ''' </summary>
        wfImageTypeMoveFirstButton = 56
        wfImageTypeMovePreviousButton = 57
        wfImageTypeMoveNextButton = 58
        wfImageTypeMoveLastButton = 59
        wfImageTypeShowDetail = 60
        wfImageTypeJobs = 61
        wfImageTypeMess = 62
        wfImageTypePress = 63
        wfImageTypeJobsBackGround = 64
        wfImageTypeMessBackGround = 65
        wfImageTypePressBackGround = 66
        wfImageTypeSearchPage = 67
        wfImageTypeSearchPageBackGround = 68
        wfImageTypeSearchPageButton = 69
        ''' <summary>
        ''' Link1 to Link9 are 70–78, so LinkN is 69 + N. This differs from the 31 + N of
        ''' wfEnumWebEntity and the 1052 + N of the texts.
        ''' </summary>
        wfImageTypeLink1 = 70
        wfImageTypeLink2 = 71
        wfImageTypeLink3 = 72
        wfImageTypeLink4 = 73
        wfImageTypeLink5 = 74
        wfImageTypeLink6 = 75
        wfImageTypeLink7 = 76
        wfImageTypeLink8 = 77
        wfImageTypeLink9 = 78
        wfImageTypeDetailRefresh = 79
        wfImageTypeB2BGetCreateReadOnly = 80
        wfImageTypeChangeCountryButton = 81
        wfImageTypeCartWRR = 82
        wfImageTypeWRRBackGround = 83
        wfImageTypeWRR = 84
        wfImageTypeProductDetailAdditional2 = 85
        wfImageTypeBlockTextBackGround = 86
        wfImageTypeShoppingButtonALLBackGround = 87
        ''' <summary>
        ''' AdditionalPartBackGround is 500, a lone value between 87 and the 3000 blocks.
        ''' </summary>
        wfImageTypeAdditionalPartBackGround = 500
        ''' <summary>
        ''' Language is 3000, the same as wfShopPropertiesTextLanguage. It also goes by
        ''' wfImageTypeCache and ImageType_Language.
        ''' </summary>
        wfImageTypeLanguage = 3000
        wfImageTypeAddIns = 4000
        ''' <summary>
        ''' AddIns takes 4000 here, so Extern and the later blocks sit 1000 higher than their text
        ''' counterparts. For example, Extern is 5000 here but 4000 as wfShopPropertiesTextExtern,
        ''' and SpecialBlockTexts is 9000 here but 8000 as a text.
        ''' </summary>
        wfImageTypeExtern = 5000
        wfImageTypeSpecialProducts = 6000
        wfImageTypeSpecialCatalog = 7000
        wfImageTypeSpecialForm = 8000
        wfImageTypeSpecialBlockTexts = 9000
        ' The same blocks under the names the link list uses.
        wfImageTypePara1 = wfImageTypeExtern
        wfImageTypeProduct1 = wfImageTypeSpecialProducts
        wfImageTypeProducts1 = wfImageTypeSpecialCatalog
        wfImageTypeForm1 = wfImageTypeSpecialForm
        wfImageTypeBlockTextImage1 = wfImageTypeSpecialBlockTexts
        wfImageTypeCache = wfImageTypeLanguage
        ImageType_Language = wfImageTypeLanguage
        ''' <summary>
        ''' QuantityAvailable1 shares 34 with AvailableQuantity, and etiAddin shares 4000 with
        ''' AddIns.
        ''' </summary>
        wfImageTypeQuantityAvailable1 = wfImageTypeAvailableQuantity
        etiAddin = wfImageTypeAddIns
    End Enum

    ''' <summary>
    ''' Who sees a block text (tdWebShopEntityParams.ShowCase).
    ''' </summary>
    Public Enum wfEnumShowCase
        ''' <summary>
        ''' All is 0, so a ShowCase that was never set reads as All.
        ''' </summary>
        wfShowCaseAll = 0
        wfShowCaseCustomer = 1
        wfShowCaseCatalogDetails = 2
        wfShowCaseProductDetails = 3
    End Enum

    ''' <summary>
    ''' The cart check of the order reference (wfShopPropPopupItemMaxOrder): none, filled in for
    ''' add-in orders, unique for web-shop orders, or both.
    ''' </summary>
    Public Enum wfEnumMaxOrderType
        ''' <summary>
        ''' OnlyWebshopOrAddIn (3) equals OnlyWebshop Or OnlyAddIn (1 Or 2). Because of that, (v And
        ''' wfMaxOrderOnlyAddIn) &lt;&gt; 0 is true for both 2 and 3, even though the enum has no
        ''' Flags attribute.
        ''' </summary>
        wfMaxOrderNo = 0
        wfMaxOrderOnlyWebshop = 1
        wfMaxOrderOnlyAddIn = 2
        wfMaxOrderOnlyWebshopOrAddIn = 3
    End Enum

    ''' <summary>
    ''' The address's double check state (ASPWebShopAddressInfo.lDoubleCheckID): 0 not yet checked,
    ''' so the order runs the check; -2 confirmed as new; above 0 the double found.
    ''' </summary>
    Public Enum wfEnumDoubleCheck
        ''' <summary>
        ''' Only 0 has a name. The values -2 and above 0 have no member, so ToString prints them as
        ''' plain numbers.
        ''' </summary>
        wfDoubleBestellungIntern = 0
    End Enum

    ''' <summary>
    ''' Content types (tdWebShopContent.Type) under the names the page table and sub-groups use.
    ''' </summary>
    Public Enum wfEnumLayout
        ''' <summary>
        ''' wfLayoutLinks is 2 and wfLayoutWebShop10 is 10, the LinkList and MainLayout entity
        ''' types.
        ''' </summary>
        wfLayoutLinks = wfEnumEntityType.wfEntityTypeLinkList
        wfLayoutWebShop10 = wfEnumEntityType.wfEntityTypeMainLayout
    End Enum

    Public Enum wfEnumShopPages
        ''' <summary>
        ''' wfShopDetailsSubEntry is 8, the same as wfEntityTypeDetailSubGroups.
        ''' </summary>
        wfShopDetailsSubEntry = wfEnumEntityType.wfEntityTypeDetailSubGroups
    End Enum

    Public Enum wfEnumB2BLoginMode
        ''' <summary>
        ''' No is 0 and therefore the value of an unassigned field of this type.
        ''' </summary>
        wfB2BLoginModeNo = 0
        ''' <summary>
        ''' Optional is 1 and Expected is 2. Any other number converts to this type without error
        ''' but matches no member.
        ''' </summary>
        wfB2BLoginModeOptional = 1
        wfB2BLoginModeExpected = 2
    End Enum

    ''' <summary>
    ''' The values are powers of two, but the enum has no Flags attribute. Complete is 4, not
    ''' Documents Or Availability (3). A combined value such as 3 has no member, and ToString gives
    ''' "3".
    ''' </summary>
    Public Enum wfEnumERPTransferMode
        ''' <summary>
        ''' Complete (4) shares no bit with Documents (1) or Availability (2). For example,
        ''' (wfERPTransferComplete And wfERPTransferDocuments) is 0, so a bit test for Documents is
        ''' false on Complete.
        ''' </summary>
        wfERPTransferNo = 0
        wfERPTransferDocuments = 1
        wfERPTransferAvailability = 2
        wfERPTransferComplete = 4
    End Enum
End Class
