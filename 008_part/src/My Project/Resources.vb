Namespace My.Resources

    ''' <summary>
    ''' The setup's embedded resources. Its two pictures are blank placeholders. The files it
    ''' installs (the server, its scripts and tools, the bundled database) are declared here but
    ''' are not part of this build: reading one stops the step that needs it with a message.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property abc() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(40, 40)
            End Get
        End Property

        Friend ReadOnly Property aaw() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(40, 40)
            End Get
        End Property

        Friend ReadOnly Property aba() As System.Drawing.Icon
            Get
                Throw Absent("aba")
            End Get
        End Property

        Private Function Absent(name As String) As Exception
            Return New System.Resources.MissingManifestResourceException(String.Concat("The embedded resource '", name, "' is not part of this build."))
        End Function

        Friend ReadOnly Property aax() As Byte()
            Get
                Throw Absent("aax")
            End Get
        End Property

        Friend ReadOnly Property aay() As Byte()
            Get
                Throw Absent("aay")
            End Get
        End Property

        Friend ReadOnly Property aaz() As Byte()
            Get
                Throw Absent("aaz")
            End Get
        End Property

        Friend ReadOnly Property abe() As Byte()
            Get
                Throw Absent("abe")
            End Get
        End Property

        Friend ReadOnly Property abf() As Byte()
            Get
                Throw Absent("abf")
            End Get
        End Property

        Friend ReadOnly Property abg() As Byte()
            Get
                Throw Absent("abg")
            End Get
        End Property

        Friend ReadOnly Property abh() As Byte()
            Get
                Throw Absent("abh")
            End Get
        End Property

        Friend ReadOnly Property abi() As Byte()
            Get
                Throw Absent("abi")
            End Get
        End Property

        Friend ReadOnly Property abj() As Byte()
            Get
                Throw Absent("abj")
            End Get
        End Property

        Friend ReadOnly Property abk() As Byte()
            Get
                Throw Absent("abk")
            End Get
        End Property

        Friend ReadOnly Property abl() As Byte()
            Get
                Throw Absent("abl")
            End Get
        End Property

        Friend ReadOnly Property abm() As Byte()
            Get
                Throw Absent("abm")
            End Get
        End Property

        Friend ReadOnly Property abn() As Byte()
            Get
                Throw Absent("abn")
            End Get
        End Property

        Friend ReadOnly Property abo() As Byte()
            Get
                Throw Absent("abo")
            End Get
        End Property

        Friend ReadOnly Property abp() As Byte()
            Get
                Throw Absent("abp")
            End Get
        End Property

        Friend ReadOnly Property abq() As Byte()
            Get
                Throw Absent("abq")
            End Get
        End Property

        Friend ReadOnly Property abr() As Byte()
            Get
                Throw Absent("abr")
            End Get
        End Property

        Friend ReadOnly Property abs() As Byte()
            Get
                Throw Absent("abs")
            End Get
        End Property

        Friend ReadOnly Property abt() As Byte()
            Get
                Throw Absent("abt")
            End Get
        End Property

        Friend ReadOnly Property abu() As Byte()
            Get
                Throw Absent("abu")
            End Get
        End Property

        Friend ReadOnly Property abv() As Byte()
            Get
                Throw Absent("abv")
            End Get
        End Property

        Friend ReadOnly Property abw() As Byte()
            Get
                Throw Absent("abw")
            End Get
        End Property

        Friend ReadOnly Property abx() As Byte()
            Get
                Throw Absent("abx")
            End Get
        End Property

        Friend ReadOnly Property aby() As Byte()
            Get
                Throw Absent("aby")
            End Get
        End Property

        Friend ReadOnly Property abz() As Byte()
            Get
                Throw Absent("abz")
            End Get
        End Property

        Friend ReadOnly Property aca() As Byte()
            Get
                Throw Absent("aca")
            End Get
        End Property

        Friend ReadOnly Property acb() As Byte()
            Get
                Throw Absent("acb")
            End Get
        End Property

        Friend ReadOnly Property acc() As Byte()
            Get
                Throw Absent("acc")
            End Get
        End Property

        Friend ReadOnly Property acd() As Byte()
            Get
                Throw Absent("acd")
            End Get
        End Property

        Friend ReadOnly Property ace() As Byte()
            Get
                Throw Absent("ace")
            End Get
        End Property

        Friend ReadOnly Property acf() As Byte()
            Get
                Throw Absent("acf")
            End Get
        End Property

        Friend ReadOnly Property acg() As Byte()
            Get
                Throw Absent("acg")
            End Get
        End Property

        Friend ReadOnly Property ach() As Byte()
            Get
                Throw Absent("ach")
            End Get
        End Property

        Friend ReadOnly Property aci() As Byte()
            Get
                Throw Absent("aci")
            End Get
        End Property

        Friend ReadOnly Property acj() As Byte()
            Get
                Throw Absent("acj")
            End Get
        End Property

        Friend ReadOnly Property ack() As Byte()
            Get
                Throw Absent("ack")
            End Get
        End Property

        Friend ReadOnly Property acl() As Byte()
            Get
                Throw Absent("acl")
            End Get
        End Property

        Friend ReadOnly Property acm() As Byte()
            Get
                Throw Absent("acm")
            End Get
        End Property

        Friend ReadOnly Property acn() As Byte()
            Get
                Throw Absent("acn")
            End Get
        End Property

        Friend ReadOnly Property aco() As Byte()
            Get
                Throw Absent("aco")
            End Get
        End Property

        Friend ReadOnly Property acp() As Byte()
            Get
                Throw Absent("acp")
            End Get
        End Property

        Friend ReadOnly Property acq() As Byte()
            Get
                Throw Absent("acq")
            End Get
        End Property

        Friend ReadOnly Property acr() As Byte()
            Get
                Throw Absent("acr")
            End Get
        End Property

        Friend ReadOnly Property acs() As Byte()
            Get
                Throw Absent("acs")
            End Get
        End Property

        Friend ReadOnly Property act() As Byte()
            Get
                Throw Absent("act")
            End Get
        End Property

        Friend ReadOnly Property acu() As Byte()
            Get
                Throw Absent("acu")
            End Get
        End Property

        Friend ReadOnly Property acv() As Byte()
            Get
                Throw Absent("acv")
            End Get
        End Property

        Friend ReadOnly Property acw() As Byte()
            Get
                Throw Absent("acw")
            End Get
        End Property

        Friend ReadOnly Property acx() As Byte()
            Get
                Throw Absent("acx")
            End Get
        End Property

        Friend ReadOnly Property acy() As Byte()
            Get
                Throw Absent("acy")
            End Get
        End Property

        Friend ReadOnly Property acz() As Byte()
            Get
                Throw Absent("acz")
            End Get
        End Property

        Friend ReadOnly Property ada() As Byte()
            Get
                Throw Absent("ada")
            End Get
        End Property

        Friend ReadOnly Property adb() As Byte()
            Get
                Throw Absent("adb")
            End Get
        End Property

        Friend ReadOnly Property adc() As Byte()
            Get
                Throw Absent("adc")
            End Get
        End Property

        Friend ReadOnly Property ade() As Byte()
            Get
                Throw Absent("ade")
            End Get
        End Property

        Friend ReadOnly Property adf() As Byte()
            Get
                Throw Absent("adf")
            End Get
        End Property

        Friend ReadOnly Property adg() As Byte()
            Get
                Throw Absent("adg")
            End Get
        End Property

        Friend ReadOnly Property adh() As Byte()
            Get
                Throw Absent("adh")
            End Get
        End Property

        Friend ReadOnly Property adi() As Byte()
            Get
                Throw Absent("adi")
            End Get
        End Property

        Friend ReadOnly Property adj() As Byte()
            Get
                Throw Absent("adj")
            End Get
        End Property

        Friend ReadOnly Property adk() As Byte()
            Get
                Throw Absent("adk")
            End Get
        End Property

        Friend ReadOnly Property adl() As Byte()
            Get
                Throw Absent("adl")
            End Get
        End Property

        Friend ReadOnly Property adm() As Byte()
            Get
                Throw Absent("adm")
            End Get
        End Property

        Friend ReadOnly Property adn() As Byte()
            Get
                Throw Absent("adn")
            End Get
        End Property

        Friend ReadOnly Property ado() As Byte()
            Get
                Throw Absent("ado")
            End Get
        End Property

        Friend ReadOnly Property adp() As Byte()
            Get
                Throw Absent("adp")
            End Get
        End Property

        Friend ReadOnly Property adq() As Byte()
            Get
                Throw Absent("adq")
            End Get
        End Property

        Friend ReadOnly Property adr() As Byte()
            Get
                Throw Absent("adr")
            End Get
        End Property

        Friend ReadOnly Property ads() As Byte()
            Get
                Throw Absent("ads")
            End Get
        End Property

        Friend ReadOnly Property adt() As Byte()
            Get
                Throw Absent("adt")
            End Get
        End Property

        Friend ReadOnly Property adu() As Byte()
            Get
                Throw Absent("adu")
            End Get
        End Property

        Friend ReadOnly Property adv() As Byte()
            Get
                Throw Absent("adv")
            End Get
        End Property

        Friend ReadOnly Property adw() As Byte()
            Get
                Throw Absent("adw")
            End Get
        End Property

        Friend ReadOnly Property adx() As Byte()
            Get
                Throw Absent("adx")
            End Get
        End Property

        Friend ReadOnly Property ady() As Byte()
            Get
                Throw Absent("ady")
            End Get
        End Property

        Friend ReadOnly Property adz() As Byte()
            Get
                Throw Absent("adz")
            End Get
        End Property

        Friend ReadOnly Property aea() As Byte()
            Get
                Throw Absent("aea")
            End Get
        End Property

        Friend ReadOnly Property aeb() As Byte()
            Get
                Throw Absent("aeb")
            End Get
        End Property

        Friend ReadOnly Property aec() As Byte()
            Get
                Throw Absent("aec")
            End Get
        End Property

        Friend ReadOnly Property aed() As Byte()
            Get
                Throw Absent("aed")
            End Get
        End Property

        Friend ReadOnly Property aee() As Byte()
            Get
                Throw Absent("aee")
            End Get
        End Property

        Friend ReadOnly Property aef() As Byte()
            Get
                Throw Absent("aef")
            End Get
        End Property

        Friend ReadOnly Property aeg() As Byte()
            Get
                Throw Absent("aeg")
            End Get
        End Property

        Friend ReadOnly Property aeh() As Byte()
            Get
                Throw Absent("aeh")
            End Get
        End Property

        Friend ReadOnly Property aei() As Byte()
            Get
                Throw Absent("aei")
            End Get
        End Property

        Friend ReadOnly Property aej() As Byte()
            Get
                Throw Absent("aej")
            End Get
        End Property

        Friend ReadOnly Property aek() As Byte()
            Get
                Throw Absent("aek")
            End Get
        End Property

        Friend ReadOnly Property ael() As Byte()
            Get
                Throw Absent("ael")
            End Get
        End Property

        Friend ReadOnly Property aem() As Byte()
            Get
                Throw Absent("aem")
            End Get
        End Property

        Friend ReadOnly Property aen() As Byte()
            Get
                Throw Absent("aen")
            End Get
        End Property

        Friend ReadOnly Property aeo() As Byte()
            Get
                Throw Absent("aeo")
            End Get
        End Property

        Friend ReadOnly Property aep() As Byte()
            Get
                Throw Absent("aep")
            End Get
        End Property

        Friend ReadOnly Property aeq() As Byte()
            Get
                Throw Absent("aeq")
            End Get
        End Property

        Friend ReadOnly Property aer() As Byte()
            Get
                Throw Absent("aer")
            End Get
        End Property

        Friend ReadOnly Property aes() As Byte()
            Get
                Throw Absent("aes")
            End Get
        End Property

        Friend ReadOnly Property aet() As Byte()
            Get
                Throw Absent("aet")
            End Get
        End Property

        Friend ReadOnly Property aeu() As Byte()
            Get
                Throw Absent("aeu")
            End Get
        End Property

        Friend ReadOnly Property aev() As Byte()
            Get
                Throw Absent("aev")
            End Get
        End Property

        Friend ReadOnly Property aew() As Byte()
            Get
                Throw Absent("aew")
            End Get
        End Property

        Friend ReadOnly Property aex() As Byte()
            Get
                Throw Absent("aex")
            End Get
        End Property

        Friend ReadOnly Property aey() As Byte()
            Get
                Throw Absent("aey")
            End Get
        End Property

        Friend ReadOnly Property aez() As Byte()
            Get
                Throw Absent("aez")
            End Get
        End Property

        Friend ReadOnly Property afa() As Byte()
            Get
                Throw Absent("afa")
            End Get
        End Property

        Friend ReadOnly Property afb() As Byte()
            Get
                Throw Absent("afb")
            End Get
        End Property

        Friend ReadOnly Property afc() As Byte()
            Get
                Throw Absent("afc")
            End Get
        End Property

        Friend ReadOnly Property afd() As Byte()
            Get
                Throw Absent("afd")
            End Get
        End Property

        Friend ReadOnly Property afe() As Byte()
            Get
                Throw Absent("afe")
            End Get
        End Property

        Friend ReadOnly Property aff() As Byte()
            Get
                Throw Absent("aff")
            End Get
        End Property

        Friend ReadOnly Property afg() As Byte()
            Get
                Throw Absent("afg")
            End Get
        End Property

        Friend ReadOnly Property afh() As Byte()
            Get
                Throw Absent("afh")
            End Get
        End Property

        Friend ReadOnly Property afi() As Byte()
            Get
                Throw Absent("afi")
            End Get
        End Property

        Friend ReadOnly Property afj() As Byte()
            Get
                Throw Absent("afj")
            End Get
        End Property

        Friend ReadOnly Property afk() As Byte()
            Get
                Throw Absent("afk")
            End Get
        End Property

        Friend ReadOnly Property afl() As Byte()
            Get
                Throw Absent("afl")
            End Get
        End Property

        Friend ReadOnly Property afm() As Byte()
            Get
                Throw Absent("afm")
            End Get
        End Property

        Friend ReadOnly Property afn() As Byte()
            Get
                Throw Absent("afn")
            End Get
        End Property

        Friend ReadOnly Property afo() As Byte()
            Get
                Throw Absent("afo")
            End Get
        End Property

        Friend ReadOnly Property afp() As Byte()
            Get
                Throw Absent("afp")
            End Get
        End Property

        Friend ReadOnly Property afq() As Byte()
            Get
                Throw Absent("afq")
            End Get
        End Property

        Friend ReadOnly Property afr() As Byte()
            Get
                Throw Absent("afr")
            End Get
        End Property

        Friend ReadOnly Property afs() As Byte()
            Get
                Throw Absent("afs")
            End Get
        End Property

        Friend ReadOnly Property aft() As Byte()
            Get
                Throw Absent("aft")
            End Get
        End Property

        Friend ReadOnly Property afu() As Byte()
            Get
                Throw Absent("afu")
            End Get
        End Property

        Friend ReadOnly Property afv() As Byte()
            Get
                Throw Absent("afv")
            End Get
        End Property

        Friend ReadOnly Property afw() As Byte()
            Get
                Throw Absent("afw")
            End Get
        End Property

        Friend ReadOnly Property afx() As Byte()
            Get
                Throw Absent("afx")
            End Get
        End Property

        Friend ReadOnly Property afy() As Byte()
            Get
                Throw Absent("afy")
            End Get
        End Property

        Friend ReadOnly Property afz() As Byte()
            Get
                Throw Absent("afz")
            End Get
        End Property

        Friend ReadOnly Property aga() As Byte()
            Get
                Throw Absent("aga")
            End Get
        End Property

        Friend ReadOnly Property agb() As Byte()
            Get
                Throw Absent("agb")
            End Get
        End Property

        Friend ReadOnly Property agc() As Byte()
            Get
                Throw Absent("agc")
            End Get
        End Property

        Friend ReadOnly Property agd() As Byte()
            Get
                Throw Absent("agd")
            End Get
        End Property

        Friend ReadOnly Property age() As Byte()
            Get
                Throw Absent("age")
            End Get
        End Property

        Friend ReadOnly Property agf() As Byte()
            Get
                Throw Absent("agf")
            End Get
        End Property

        Friend ReadOnly Property agg() As Byte()
            Get
                Throw Absent("agg")
            End Get
        End Property

        Friend ReadOnly Property agh() As Byte()
            Get
                Throw Absent("agh")
            End Get
        End Property

        Friend ReadOnly Property agi() As Byte()
            Get
                Throw Absent("agi")
            End Get
        End Property

        Friend ReadOnly Property agj() As Byte()
            Get
                Throw Absent("agj")
            End Get
        End Property

        Friend ReadOnly Property agk() As Byte()
            Get
                Throw Absent("agk")
            End Get
        End Property

        Friend ReadOnly Property agl() As Byte()
            Get
                Throw Absent("agl")
            End Get
        End Property

        Friend ReadOnly Property agm() As Byte()
            Get
                Throw Absent("agm")
            End Get
        End Property

        Friend ReadOnly Property agn() As Byte()
            Get
                Throw Absent("agn")
            End Get
        End Property

        Friend ReadOnly Property ago() As Byte()
            Get
                Throw Absent("ago")
            End Get
        End Property

        Friend ReadOnly Property agp() As Byte()
            Get
                Throw Absent("agp")
            End Get
        End Property

        Friend ReadOnly Property agq() As Byte()
            Get
                Throw Absent("agq")
            End Get
        End Property

        Friend ReadOnly Property agr() As Byte()
            Get
                Throw Absent("agr")
            End Get
        End Property

        Friend ReadOnly Property ags() As Byte()
            Get
                Throw Absent("ags")
            End Get
        End Property

        Friend ReadOnly Property agt() As Byte()
            Get
                Throw Absent("agt")
            End Get
        End Property

        Friend ReadOnly Property agu() As Byte()
            Get
                Throw Absent("agu")
            End Get
        End Property

        Friend ReadOnly Property agv() As Byte()
            Get
                Throw Absent("agv")
            End Get
        End Property

        Friend ReadOnly Property agw() As Byte()
            Get
                Throw Absent("agw")
            End Get
        End Property


    End Module

End Namespace
