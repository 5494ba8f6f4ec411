' Holds the shared settings, codes, domain lists, HTML fragments and small helpers used when
' processing search results files. Integer constants give numbers to search types, ADM levels and
' report types, and s_ADMName turns an ADM code into a label for output. The Public fields act as
' program-wide switches and pipe-separated domain lists that any code can read or change at run
' time. i_ConsolidateURLsInLongResultsFile reads a tab-separated results file and merges every
' line with the same first field into one output line, returning how many distinct first fields it
' found. MakeSearchMarketsFile writes a markets string to a file named after a query file.
Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' Search type codes run from 1 to 5, so an Integer left at its default of 0 matches none of
    ''' them.
    ''' </summary>
    Public Const SEARCH_TYPE_UNIQUE As Integer = 1
    Public Const SEARCH_TYPE_ALL As Integer = 2
    Public Const SEARCH_TYPE_ALL_ADVANCED As Integer = 3
    Public Const SEARCH_TYPE_FIRST_WORD As Integer = 4
    Public Const SEARCH_TYPE_MAIN_WITHOUT_SQUARE_BRACKETS As Integer = 5

    ''' <summary>
    ''' ADM codes run from 0 to 5, but they are not declared in numeric order: ADM_DIRECTORY_NO is 5
    ''' and sits above ADM_DOMAIN. s_ADMName has a label only for codes 0 to 4, so ADM_DIRECTORY_NO
    ''' comes back as "none".
    ''' </summary>
    Public Const ADM_URL As Integer = 0
    Public Const ADM_DIRECTORY_NO As Integer = 5
    Public Const ADM_DOMAIN As Integer = 1
    Public Const ADM_SITE As Integer = 2
    Public Const ADM_STLD As Integer = 3
    Public Const ADM_TLD As Integer = 4

    ''' <summary>
    ''' Standard is 0, the default value of an Integer, so igReportType reads as a standard report
    ''' until something sets it to Report_Type_Web_Impact_Audit.
    ''' </summary>
    Public Const Report_Type_Web_Impact_Audit As Integer = 1
    Public Const Report_Type_Standard As Integer = 0

    ''' <summary>
    ''' Fields declared Public in a Module have a single copy for the whole program, so a change
    ''' made anywhere is seen everywhere. All of these Boolean switches start as False.
    ''' </summary>
    Public bgRestrictedVersion As Boolean = False
    Public bgVerbose As Boolean = False 'True = tell you everything. False= normal.
    Public bgIncludeQuerySplittingInRestrictedVersion As Boolean = False
    Public bgYouTubeVersion As Boolean = False
    Public bgNetworkVersion As Boolean = False
    ''' <summary>
    ''' Neither Integer is initialised here, so both start at 0. For igReportType that equals
    ''' Report_Type_Standard.
    ''' </summary>
    Public igReportType As Integer
    Public igReportDefaultCountingUnit As Integer
    Public sgSearchMarketListToUse As String = ""
    Public bgCopyInputFileToReflectSearchOptions As Boolean = False
    ''' <summary>
    ''' The prefix stops after the meta line and leaves the head element open. Code that uses it
    ''' must add the title and the closing head tag before the body. Each doubled quote in the
    ''' literal becomes one quote character, and each line ends with CR LF.
    ''' </summary>
    Public sgStandardHTMLStartUpToTitleLine As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"">" & vbCrLf & _
                                    "<html>" & vbCrLf & _
                                    "<head>" & vbCrLf & _
                                    "   <meta http-equiv=content-type content=""text/html; charset=UTF-8"">" & vbCrLf ' for URLs with Chinese characters

    ''' <summary>
    ''' Each disclaimer fragment starts with an h2 "Notes" heading followed by paragraphs, so it
    ''' belongs inside the body element, after the results content.
    ''' </summary>
    Public sgBingBottomPageDisclaimer As String = "<h2>Notes</h2>" & vbCrLf & _
                "<p>Thanks to <a href=""http://www.bing.com/"">Bing</a> for supplying these results</p>" & vbCrLf & _
                 "<p>Use of this service constitutes acceptance of Bing's Terms of Use</a>.</p>" & vbCrLf

    Public sgGoogleBottomPageDisclaimer As String = "<h2>Notes</h2>" & vbCrLf & _
            "<p>Thanks to <a href=""http://www.google.com/"">Google</a> for supplying these results</p>" & vbCrLf


    'GROUP TOGETHER THESE CONTROLS THAT ARE RELEVANT FOR files to be processed.
    Public bgReportHCEs As Boolean = False
    Public bgConvertMNLCSDataToBinaryBeforeProcessing As Boolean = False
    ''' <summary>
    ''' Two second-level labels, separated by a pipe. Whatever reads the list has to split it on
    ''' "|".
    ''' </summary>
    Public sgAcademicSTLDs As String = "ac|edu"

    ''' <summary>
    ''' Entries are separated by pipes and come in mixed forms. Some are full host names, some start
    ''' with a dot, and some are fragments such as "ieee", "journal." and "journals.", which are not
    ''' complete host names. Each continuation piece ends with a pipe so that the next piece starts
    ''' a new entry.
    ''' </summary>
    Public sgPublisherDomainParts As String = "iopscience.iop.org|toc.proceedings.com|tandfonline.com|.springer.com|pdfs.semanticscholar.org|.sagepub.com|" & _
            "www.computer.org|.mitpressjournals.org|.mdpi.com|.emeraldinsight.com|.crcnetbase.com|.jpier.org|" & _
            ".japmaonline.org|.beck-shop.de|.scirp.org|ieee|.phmsociety.org|spie.org|.worldscientific.com|journal.|.scientific.net|.ijarse.com|" & _
            ".frontiersin.org|researchgate.net|sciencedirect.com|europepmc.org|sciendo.com|journals.|.scielo.|oup.com|wiley.com|semanticscholar.org|meraldgrouppublishing.com|cambridge.org|" & _
            "springermedizin.de|biomedcentral.com|degruyter.com|liebertpub.com|www.ncbi.nlm.nih.gov|nature.com|thelancet.com|" & _
            "cyberleninka.ru|doi.org"
    ''' <summary>
    ''' This list mixes generic words (eprints, thesis, research), full host names, names with a
    ''' leading dot, and patterns that start or end with "*" or contain a path, query or port. When
    ''' editing, each piece joined by "&amp;" must carry exactly one "|" at the join. The join after
    ''' "redalyc.uaemex.mx" puts it at the start of the next piece. A missing pipe would fuse two
    ''' names into one entry, and a doubled pipe would create an empty entry.
    ''' </summary>
    Public sgRepositoryDomainPartsIncomplete As String = "eprints|eprint|dspace|edoc|epublications|epubs|publications|publikationen|ethesis|thesis|openrepository|openaire|openair|openarchive|archives-ouvertes|research|" & _
            "archiv|opus|bibliothek|arxiv.org|cdsads.u-strasbg.fr|slac.stanford.edu|philpapers.org|biomedcentral.com|papers.ssrn.com|" & _
            "philsci-archive.pitt.edu|sammelpunkt.philo.at|cdsweb.cern.ch|vixra.org|adsabs.harvard.edu|" & _
            "citeseer.ist.psu.edu|cogprints.org|xxx.lanl.gov|citeseerx.ist.psu.edu|dialnet.unirioja.es|scielo|redalyc.uaemex.mx" & _
            "|repec.org|ukpmc.ac.uk|diva-portal.org|" & _
            "sci-gems.math.bas.bg|research.bfu.bg|research.uni-sofia.bg|" & _
            "dial.academielouvain.be|kce.docressources.info|archief.bondbeterleefmilieu.be|doks.kdg.be|doks.khk.be|lirias.kuleuven.be|" & _
            "bictel.ulg.ac.be|orbi.ulg.ac.be|difusion.academiewb.be|bib.ulb.ac.be|digitheque.ulb.ac.be|ir.anet.ua.ac.be|biblio.ugent.be|" & _
            "doclib.uhasselt.be|oar.onroerenderfgoed.be|doks.xios.be|" & _
            "dml.cz|database.aipberoun.cz|invenio.ntkcz.cz|otik.uk.zcu.cz|" & _
            "aub.aau.dk|orgprints.org|.hprints.org|diggy.ruc.dk|orbit.dtu.dk|sysdoc.com.dtu.dk|pure.au.dk|icking-music-archive.org|" & _
            "e-ait.tlulib.ee|.arhiivikeskus.ee|digiarhiiv.ee|digar.nlib.ee|digi.lib.ttu.ee|" & _
            ".otalib.fi|joypub.joensuu.fi|doria.fi|jultika.oulu.fi|tampub.uta.fi|acta.uta.fi|helda.helsinki.fi|.vtt.fi|" & _
            "numerique.bibliotheque.toulouse.fr|gallica.bnf.fr|vizier.u-strasbg.fr|.cn2sv.cnrs.fr|medihal.archives-ouvertes.fr|" & _
            "edutice.archives-ouvertes.fr|*archivesic.ccsd.cnrs.fr|*hal.archives-ouvertes.fr|*tel.archives-ouvertes.fr|" & _
            "*halshs.archives-ouvertes.fr|*.sist.sn/cgi-bin/library|*.enssib.fr/bibliotheque-numerique*|hal-hcl.archives-ouvertes.fr|" & _
            "irevues.inist.fr|lara.inist.fr|memsic.ccsd.cnrs.fr|.opengrey.eu|hal.ird.fr|*documentation.ird.fr|doc.sciencespo-lyon.fr|" & _
            "archimer.ifremer.fr|jeannicod.ccsd.cnrs.fr|*savoirspartages.mines-telecom.fr|phy043.tours.inra.fr|.inserm.fr|.hal.inserm.fr|hal.inria.fr|" & _
            "*cemoa.irstea.fr|sportdocs.insep.fr|.revues.org|hal.in2p3.fr|artxiker.ccsd.cnrs.fr|pastel.paristech.fr|biuedocs.univ-bpclermont.fr|" & _
            "artur.univ-fcomte.fr|petale.univ-lorraine.fr|institut-montagne.org|oatao.univ-toulouse.fr|crystallography.net|bvh.univ-tours.fr|" & _
            "num-scd-ulp.u-strasbg.fr|presses.univ-lyon2.fr|basepub.dauphine.fr|hal.upmc.fr|jubilotheque.upmc.fr|dumas.ccsd.cnrs.fr|" & _
            "freidok.uni-freiburg.de|epic.awi.de|pangaea.de|digitale-sammlungen.de|" & _
            "ostdok.de|swop.bsz-bw.de|doris.bfs.de|verbund-swop.bsz-bw.de|doris.bfs.de|" & _
            "*oops.uni-oldenburg.de|*se.informatik.uni-oldenburg.de:30000|" & _
            "*eldiss.uni-kiel.de/macau/content/below/*|*deposit.ddb.de|*.egms.de|" & _
            "*econstor.eu|*elib.dlr.de|*.dlr.de/vf/en/desktopdefault.aspx/tabid-941*|" & _
            "*modelle.clearingstelle-verkehr.de|" & _
            "tobias-lib.uni-tuebingen.de|timms.uni-tuebingen.de|" & _
            ".hb.fh-muenster.de|*deposit.fernuni-hagen.de|.db-thueringen.de|.ssoar.info|" & _
            "webdoc.sub.gwdg.de|.pedocs.de|docserv.uni-duesseldorf.de|" & _
            "oceanrep.geomar.de|*zitmac05.hzg.de/fmi/xsl/publikat/*|*opus.unibw-hamburg.de|" & _
            "*opus.bsz-bw.de/hsaa*|*h-da.de/medien/publikation-2*|" & _
            "*opus.bsz-bw.de/hses|*opus.bsz-bw.de/fhlb*|*ask23.hfbk-hamburg.de/draft*|" & _
            "*opus.bsz-bw.de/htwg*|*opus.bsz-bw.de/hshn*|*opus.bsz-bw.de/hsmw*|" & _
            "*sammlungen.ub.uni-frankfurt.de|*publikationen.ub.uni-frankfurt.de|" & _
            "*geb.uni-giessen.de/geb*|*ubka.uni-karlsruhe.de/eva*|" & _
            "*opac.fzk.de:81/de/fzk_oai_qsim_frm.html*|*.opus-bayern.de/ku-eichstaett*|" & _
            "*edoc.ku-eichstaett.de|*edoc.ub.uni-muenchen.de|*mut.mhn.de|" & _
            "*epub.ub.uni-muenchen.de|*sundoc.bibliothek.uni-halle.de/pub/*|" & _
            "*edoc.bibliothek.uni-halle.de/content/below/*|*pubman.mpdl.mpg.de|*edoc.mpg.de|" & _
            "*mpifg.de/pu/*|*echo.mpiwg-berlin.mpg.de|*e-docs.geo-leo.de|" & _
            "*.ub.ovgu.de/publizieren/publizieren/elektronische_dissertationen.html|" & _
            "*opus.bsz-bw.de/phhd*|*opus.bsz-bw.de/phsg*|*opus.bsz-bw.de/hsbwgt*|" & _
            "*opus.bsz-bw.de/phka*|*opus.bsz-bw.de/hsrt*|*opus.bsz-bw.de/phlb*|" & _
            "*uni-marburg.de/bis/digitale_bibliothek/archivserver*|*edoc.gfz-potsdam.de/pik*|" & _
            "*bth.rwth-aachen.de/opus*|" & _
            "*edoc.rki.de|*ub.ruhr-uni-bochum.de/DigiBib/DissListen/DissStart.html|" & _
            "*archiv.ub.uni-heidelberg.de/artdok*|*archiv.ub.uni-heidelberg.de|" & _
            "*archiv.ub.uni-heidelberg.de/propylaeumdok/index.php*|*.qucosa.de|" & _
            "*drops.dagstuhl.de|digibib.tu-braunschweig.de|tudigit.ulb.tu-darmstadt.de|" & _
            "tukart.ulb.tu-darmstadt.de|tuprints.ulb.tu-darmstadt.de|" & _
            "doku.b.tu-harburg.de|mediatum.ub.tum.de|zs.thulb.uni-jena.de/content/below/*|" & _
            "*opus4.kobv.de/opus4-bamberg/home*|*kola.opus.hbz-nrw.de|" & _
            "*opus.bibliothek.uni-augsburg.de/opus4/home*|*opus.ub.uni-bayreuth.de|" & _
            "*biecoll.ub.uni-bielefeld.de|*.ub.uni-bielefeld.de/english/diglib|" & _
            "*pub.uni-bielefeld.de|*hss.ulb.uni-bonn.de/diss_online*|*elib.suub.uni-bremen.de|" & _
            "*gauss.suub.uni-bremen.de/suub/hist/*|*.unibw.de/unibib/digibib/ediss|" & _
            "*opus.kobv.de/udk*|*saardok.bsz-bw.de|*scidok.sulb.uni-saarland.de|" & _
            "*psydok.sulb.uni-saarland.de|*eldorado.uni-dortmund.de:8080|" & _
            "*duepublico.uni-duisburg-essen.de|*opus.bsz-bw.de/ubhi*|" & _
            "*ub.uni-hohenheim.de/opus0.html|*kobra.bibliothek.uni-kassel.de|" & _
            "*kops.ub.uni-konstanz.de|*w1.ub.uni-konstanz.de/opus-ubkn*|" & _
            "*kirke.ub.uni-lueneburg.de|*ub-madoc.bib.uni-mannheim.de|" & _
            "*mzes.uni-mannheim.de/fs_publikationen_e.html|*repositorium.uni-osnabrueck.de|" & _
            "*opus-bayern.de/uni-passau*|" & _
            "*opus.kobv.de/ubp*|*epub.uni-regensburg.de|*dokumentix.ub.uni-siegen.de/opus*|" & _
            "*elib.uni-stuttgart.de/opus*|*informatik.uni-stuttgart.de|" & _
            "*ubt.opus.hbz-nrw.de|*opus.bibliothek.uni-wuerzburg.de|" & _
            "*elpub.bib.uni-wuppertal.de|*e-archive.informatik.uni-koeln.de|" & _
            "*gdea.informatik.uni-koeln.de|*kups.ub.uni-koeln.de|*opus-bayern.de/fh-wue-sw*|" & _
            "*vts.uni-ulm.de|*opus.bsz-bw.de/kidoks*|*miami.uni-muenster.de|" & _
            "*epub.wupperinst.org|*zas.gwz-berlin.de|" & _
            "*ceu.archives.ceu.hu|*.library.ceu.hu/ETD.html|*pdc.ceu.hu|*rss.archives.ceu.hu|" & _
            "*edok.lib.uni-corvinus.hu|*unipub.lib.uni-corvinus.hu|*phd.lib.uni-corvinus.hu|" & _
            "*real.mtak.hu|*.elib.hu|*huveta.hu|*dea.lib.unideb.hu/dea*|*midra.uni-miskolc.hu|" & _
            "*eprints.ictp.it|*.digibess.it|*bioversityinternational.org/nc/publications/*|" & _
            "*archenvimat.pz.cnr.it|*biblio-eprints.bo.cnr.it|*eprints.bice.rm.cnr.it|" & _
            "*eprints.rclis.org|*cadmus.eui.eu|*open-pub.iasma.it|*gruppofrattura.it|" & _
            "*e-theses.imtlucca.it|*eprints.imtlucca.it|*isfoloa.isfol.it|*puma.isti.cnr.it|" & _
            "*eprints.stoa.it|*dspace.iss.it|*eprints.jiia.it:8080|*eprints.luiss.it|" & _
            "*www2.mate.polimi.it/convegni*|*porto.polito.it|*pos.sissa.it|" & _
            "*digitallibrary.sissa.it|*doc.sspal.it|*193.204.12.15|*cab.unime.it/CDSware09*|" & _
            "*ilithia.unicampus.it/ilithia*|*tesionline.unicatt.it|" & _
            "*road.unimol.it|*dspace.unitus.it|*veprints.unica.it|*dspace.unict.it|" & _
            "*eprints.unife.it/tesi*|*e-prints.unifi.it|*air.unimi.it|*armida.unimi.it|" & _
            "*fedoa.unina.it|*openarchive.unior.it/up.unipg.it*|*art.torvergata.it|" & _
            "*elea.unisa.it:8080/jspui*|*eprints.uniss.it|*oasi.asb.unisi.it|" & _
            "*aperto.unito.it|*eprints-phd.biblio.unitn.it|*eprints.biblio.unitn.it|" & _
            "*openstarts.units.it/dspace*|*univr.it/main?ent=catalogoaol&page=pubblicazioni*|" & _
            "*padis.uniroma1.it|*insubriaspace.cilea.it|*dspace-roma3.caspur.it|" & _
            "*160.97.80.9:8080/jspui|*aisberg.unibg.it|*campus.cib.unibo.it|" & _
            "*amsacta.unibo.it|*amsdottorato.cib.unibo.it|*amslaurea.cib.unibo.it|" & _
            "*boa.unimib.it|*archiviomarini.sp.unipi.it|*etd.adm.unipi.it|*eprints.adm.unipi.it|" & _
            "*openarchive.univpm.it/jspui*|*dspace-unipr.cilea.it|*lear.unive.it|" & _
            "*paduaresearch.cab.unipd.it|*tesi.cab.unipd.it|*aup.nl/do.php?a=show_visitor_repository*|" & _
            "*repository.cwi.nl|*eres.scix.net/cgi-bin/works/Home*|*repub.eur.nl|" & _
            "*fontysmediatheek.nl/wiki/home/Fontys_Publicaties*|*library.imiscoe.org|" & _
            "*openaccess.leidenuniv.nl|*repository.naturalis.nl|*oapen.org/home|*dspace.ou.nl|" & _
            "*repository.ubn.ru.nl|*rivm.openrepository.com/rivm*|*ir.rug.nl|*depot.knaw.nl|" & _
            "*search4dev.nl|*repository.tudelft.nl|*repository.tue.nl|*dbiref.uvt.nl/iPort?db=wo*|" & _
            "*igitur-archive.library.uu.nl|*dare.uva.nl|*darchief.ub.unimaas.nl|*doc.utwente.nl|" & _
            "*dare.ubvu.vu.nl|*library.wur.nl/way*|*repozytorium.amu.edu.pl/jspui*|" & _
            "*vtls.cyf-kr.edu.pl/cgi-bin/abc-k/chameleon*|*dlibra.up.krakow.pl:8080/dlibra/dlibra*|" & _
            "*cybra.lodz.pl/dlibra*|*dlibra.bibliotekaelblaska.pl/dlibra*|*bc.dominikanie.pl/dlibra*|" & _
            "*mbc.cyfrowemazowsze.pl/dlibra*|*kpbc.umk.pl/dlibra*|*bcdl.pl/dlibra*|*delta.cbr.edu.pl/dlibra*|" & _
            "*zbc.ksiaznica.szczecin.pl/dlibra*|*bc.ore.edu.pl/dlibra*|*cyfrowa.chbp.chelm.pl/dlibra*|" & _
            "*rcin.org.pl/dlibra*|*sanockabibliotekacyfrowa.pl/dlibra*|*ecnis.openrepository.com/ecnis*|" & _
            "*digital.fides.org.pl/dlibra*|*bibliotekaormianska.pl/dlibra*|*.archiwum.ormianie.pl|" & _
            "*pbc.gda.pl/dlibra*|*ibc.ilawa.pl/dlibra*|*.repcyfr.pl/dlibra*|*jbc.bj.uj.edu.pl/dlibra*|*.kbc.krosno.pl/dlibra*|" & _
            "*bc.wimbp.lodz.pl/dlibra*|*dlibra.biblioteka.tarnow.pl/dlibra*|*.dlibra.karta.org.pl/dlibra*|" & _
            "*cw.kul.lublin.pl/dlibra*|*dlibra.tu.koszalin.pl/dlibra*|*kbc.krosno.pl/dlibra*|" & _
            "*pbc.biaman.pl/dlibra*|*bc.pollub.pl/dlibra*|" & _
            "*mtg-malopolska.org.pl/bibliotekacyfrowa.html|*bbc.mbp.org.pl/dlibra*|*mbp.tarnobrzeg.pl|" & _
            "*tbc.tarnobrzeg.pl/dlibra*|*bibliotekacyfrowa.eu/dlibra*|*bc.mbpradom.pl/dlibra*|" & _
            "*biblioteka.kolbuszowa.pl/dlibra*|*.polona.pl/dlibra*|*pbi.edu.pl|" & _
            "*cyfrowa.biblioteka.krakow.pl|*archiwumagnieszkiosieckiej.pl/dlibra*|" & _
            "*eprints.ibb.waw.pl|*cyfrowaetnografia.pl/dlibra*|*.biblos.pk.edu.pl/bc|*dbc.wroc.pl/dlibra*|" & _
            "*zet10.ipee.pwr.wroc.pl|*bcpw.bg.pw.edu.pl/dlibra*|*mbc.fundacjamorska.org/dlibra*|" & _
            "*cyfrowa.pbp.sieradz.pl/dlibra*|*biblioteka.wejherowo.pl/dlibra/dlibra*|" & _
            "*.wbc.poznan.pl/dlibra*|*.pbc.rzeszow.pl|*bc.bdsandomierz.pl/dlibra*|" & _
            "*delibra.bg.polsl.pl/dlibra*|*biblioteka.nowahumanistyka.pl|" & _
            "*bc.klf.uw.edu.pl|*ebuw.uw.edu.pl/dlibra*|*bbc.uw.edu.pl/dlibra*|" & _
            "*cbdu.id.uw.edu.pl|*dir.icm.edu.pl/pl|*otworzksiazke.pl|*depot.ceon.pl|*.sbc.org.pl/dlibra*|" & _
            "*bcul.lib.uni.lodz.pl/dlibra*|*dspace.uni.lodz.pl:8080/xmlui*|*dlibra.bg.uwm.edu.pl/dlibra*|" & _
            "*.bibliotekacyfrowa.pl/dlibra*|" & _
            "*zbc.uz.zgora.pl/dlibra*|*sbc.wbp.kielce.pl/dlibra*|*obc.opole.pl/dlibra*|" & _
            "*mbc.malopolska.pl/dlibra*|" & _
            "*infodigital.opandalucia.es/bvial*|*infodigital.opandalucia.es/oplex*|" & _
            "*aen.es/biblioteca-y-documentacion*|*bibliotecadigital.getafe.es/bvgetafe/i18n/estaticos/contenido.cmd?pagina=estaticos/presentacion*|" & _
            "*bne.es/es/Catalogos/BibliotecaDigital/*|*bivaldioai.gva.es/es/cms/elemento.cmd?id=estaticos/paginas/*|" & _
            "*.cita-aragon.es/citarea*|*bibliotecadigital.educarm.es/i18n/estaticos/contenido.cmd?pagina=*|" & _
            "*bibliotecavirtualmadrid.org/bvmadrid_publicacion/i18n/estaticos/contenido.cmd?pagina=*|*digital.csic.es|" & _
            "*.recercat.net|*raco.cat|*.tdx.cat|*eoi.es/savia/pubman|*edtb.euskomedia.org|*hedatuz.euskomedia.org|" & _
            "*cervantesvirtual.com|*larramendi.es/i18n/estaticos/contenido.cmd?pagina=*|*digital.march.es/ceacs-ir|" & _
            "*mapfre.com/museoseg/es/estaticos/contenido.cmd?*|*guni-rmies.net/info/default.php?id=134*|" & _
            "*.invenia.es|*bvrajyl.insde.es/i18n/estaticos/contenido.cmd?pagina=*|" & _
            "*scielo.isciii.es|*.repositorio.ieo.es|*juntadeandalucia.es/index.html|" & _
            "*bibliotecadigital.jcyl.es/i18n/estaticos/contenido.cmd?pagina=*|*bibliotecadigital.jcyl.es/i18n/estaticos/contenido.cmd?pagina=*|" & _
            "*mapfre.com/documentacion/publico/i18n/consulta/*|*prensahistorica.mcu.es/es/estaticos/contenido.cmd?pagina=*|" & _
            "*bvpb.mcu.es/es/estaticos/contenido.cmd?pagina=*|*bibliotecavirtualdefensa.es/BVMDefensa/i18n/estaticos/contenido.cmd?pagina=*|" & _
            "*alhambra-patronato.es/ria*|*bibliopsiquis.com|*repositorio.racordoba.es/jspui*|*bibliotecadigital.rah.es/dgbrah/i18n/estaticos/contenido.cmd?pagina=*|" & _
            "*ribei.org|*memoriadigitalvasca.es|*digitool-uam.greendata.es/R*|*e-archivo.uc3m.es|*eprints.ucm.es|*revistas.ucm.es|" & _
            "*dspace.uah.es/dspace*|*repositorio.ual.es/jspui*|*dspace.ubu.es:8080/tesis*|*dspace.ubu.es:8080/trabajosacademicos|" & _
            "*repositorio.unican.es/xmlui*|*ruidera.uclm.es/xmlui*|*rodin.uca.es:8081/xmlui*|*helvia.uco.es/xmlui*|" & _
            "*digibug.ugr.es|*rabida.uhu.es/dspace*|*dialnet.unirioja.es|*archivografico.ulpgc.es|" & _
            "*acceda.ulpgc.es|*mdc.ulpgc.es/portal/mdc1/1|*buleria.unileon.es|*riuma.uma.es|*digitum.um.es/xmlui*|" & _
            "*dspace.unav.es/dspace*|*coleccionfff.unav.es/bvunav/i18n/estaticos/contenido.cmd?pagina=estaticos/presentacion|" & _
            "*ria.asturias.es|*digibuo.uniovi.es/dspace*|*gredos.usal.es/jspui|*uvadoc.uva.es|*addi.ehu.es|*dspace.unia.es|*e-spacio.uned.es/fez|*academica-e.unavarra.es|" & _
            "*repositorio.bib.upct.es/dspace*|*oa.upm.es|*eciencia.urjc.es/dspace*|" & _
            "ddd.uab.cat|dugi-doc.udg.edu|*dugifonsespecials.udg.edu|*diobma.udg.edu|" & _
            "*ibdigital.uib.es/greenstone/cgi-bin/library.cgi|*repositori.udl.cat|*roderic.uv.es|" & _
            "*repositori.uji.es|*openaccess.uoc.edu/webapps/o2|*riunet.upv.es|*upcommons.upc.edu/e-prints|" & _
            "*upcommons.upc.edu/revistes|*upcommons.upc.edu/pfc|*upcommons.upc.edu/video|*repositori.upf.edu|" & _
            "*rua.ua.es/dspace*|*zaguan.unizar.es|" & _
            "*etheses.whiterose.ac.uk|*eprints.whiterose.ac.uk|*repository.abertay.ac.uk/jspui|" & _
            "*cadair.aber.ac.uk/dspace*|*eprints.aktors.org|*eprints.agentlink.org|*angliaruskin.openrepository.com|" & _
            "*archaeologydataservice.ac.uk|*.aet.reorient.org.uk|*repository.alt.ac.uk|*www1.aston.ac.uk/research/aura*|" & _
            "*repository.bangor.ac.uk|*eprints.bbk.ac.uk|*bbktheses.da.ulcc.ac.uk|*eprints.bournemouth.ac.uk|*sounds.bl.uk|" & _
            "*greenstone.flib.sci.am/gsdl/cgi-bin/library.cgi?p=about&c=armenian|*clinmed.netprints.org|*vle.bromley.ac.uk/dspace*|" & _
            "*bura.brunel.ac.uk|*dspace.bucks.ac.uk/dspace*|*create.canterbury.ac.uk|*repository.uwic.ac.uk/dspace*|*orca.cardiff.ac.uk|" & _
            "*redress.lancs.ac.uk/Learning_Space|*openaccess.city.ac.uk|*curve.coventry.ac.uk/open*|" & _
            "*dspace.lib.cranfield.ac.uk|*naca.central.cranfield.ac.uk|*dora.dmu.ac.uk|" & _
            "*dfid.gov.uk/R4D|*etheses.dur.ac.uk|*dro.dur.ac.uk|*esrc.ac.uk/impacts-and-findings/research-catalogue/*|" & _
            "*repository.edgehill.ac.uk|*opendepot.org|*sharegeo.ac.uk|*eprints.erpanet.org|*.elmwood.ac.uk/about/college-documents|" & _
            "*viewfinder.english-heritage.org.uk|*figshare.com|*foodbase.org.uk|*gtcni.openrepository.com/gtcni|" & _
            "*esearchonline.gcu.ac.uk|*epubs.glyndwr.ac.uk|*eprints.goldsmiths.ac.uk|*spiral.imperial.ac.uk|*economicsnetwork.ac.uk/links/othertl.htm|" & _
            "*lx.iriss.org.uk|*publications.icr.ac.uk|*opendocs.ids.ac.uk|*dera.ioe.ac.uk|*nanoarchive.org|*ie-repository.jisc.ac.uk|" & _
            "*repository.keele.ac.uk/search|*calcium.dcs.kcl.ac.uk|*eprints.kingston.ac.uk|*eprints.lancs.ac.uk|*.leodis.net|*repository.leedsmet.ac.uk|" & _
            "*etheses.lse.ac.uk|*eprints.lse.ac.uk|*researchonline.lshtm.ac.uk|*dspace.lboro.ac.uk/dspace-jspui|*e-space.mmu.ac.uk|" & _
            "*eprints.mdx.ac.uk|*open.jorum.ac.uk/xmlui*|*researchrepository.napier.ac.uk|*sabella.mba.ac.uk|" & _
            "*repository.nms.ac.uk|*openfields.org.uk|*nora.nerc.ac.uk|*precedings.nature.com|nrl.northumbria.ac.uk|pubs.or08.ecs.soton.ac.uk|" & _
            "oro.open.ac.uk|miis.maths.ox.ac.uk|eresearch.qmu.ac.uk|qmro.qmul.ac.uk|.reorient.org.uk|rhro.rhul.ac.uk|" & _
            "sas-space.sas.ac.uk|repo.sire.ac.uk|shura.shu.ac.uk"
    ''' <summary>
    ''' The first fifteen generic words match the start of sgRepositoryDomainPartsIncomplete, except
    ''' that "research" is left out. Four specific hosts follow them.
    ''' </summary>
    Public sgRepositoryDomainPartsMain As String = "eprints|eprint|dspace|edoc|epublications|epubs|publications|publikationen|ethesis|thesis|openrepository|openaire|openair|openarchive|archives-ouvertes|medrxiv.org|arxiv.org|researchsquare.com|.scienceopen.com"
    ''' <summary>
    ''' Pipe-separated like the other lists. It has two entries.
    ''' </summary>
    Public sgSpamDomainsList As String = "keyword|xpin24.com"

    ''' <summary>
    ''' Entries are separated by pipes, and some pieces start with "|" while others end with it.
    ''' When a line is added or moved, keep exactly one pipe at each "&amp;" join, or two names will
    ''' run together.
    ''' </summary>
    Public sgUNSites As String = "amis-outlook.org|fao.org|ifad.org|" & _
            "reliefweb.int|tiph.org|un.am|un.org|unausa.org|" & _
            "unctad.org|unescap.org" & _
            "|unevaluation.org|unfccc.int|unicef-irc.org" & _
            "|uniraq.org|unjobs.org|unric.org|unsystem.org" & _
            "|unesco.org|unhabitat.org|unhcr.org" & _
            "|unfoundation.org|unfpa.org|unrwa.es|unrwausa.org|unrwaitalia.org|undp.org" & _
            "|unicef.org|unicef.org.uk|unido.org|unscn.org|icao.int|unaids.org|" & _
            "unep.org|unep-wcmc.org|unrwa.org" & _
            "|unwto.org|upu.int|ilo.org" & _
            "|imf.org|wipo.int|imo.org|wmo.int|itu.int|worldbank.org|unesco.org" & _
            "|unssc.org|unidir.org|unu.edu|unitar.org|unwomen.org|unops.org|who.int|who.org|wfp.org"

    ''' <summary>
    ''' Builds the per-URL summary in one pass. Each input line is split on tabs, and its first
    ''' field is looked up in a trie made of sURLs, iTrieLeft and iTrieRight. The third field is
    ''' then added to that URL's slot in sValues. After the input is closed, each stored URL is
    ''' written with its joined values and the character length of that joined text. The result is
    ''' the number of distinct first fields, read from iURLCount after the trie lookups.
    ''' </summary>
    Public Function i_ConsolidateURLsInLongResultsFile(ByRef sLongResultsFileName As String, ByVal sOneUniqueURLPerLineFileName As String) As Integer
        Dim iTrieLeft() As Integer, iTrieRight() As Integer
        ' The line count sets the array sizes, since no file can yield more distinct URLs than it
        ' has lines.
        Dim iLineCount As Integer = i_CountLinesInFile(sLongResultsFileName, False)
        Dim iURLCount As Integer = 0, i As Integer, iPosition As Integer
        Dim sLine As String
        Dim sSplit() As String
        ' Declaring (iLineCount) gives indices 0 to iLineCount, which is one more slot than there
        ' are lines. The output loop reads slots 1 to iURLCount, so every line can bring a new URL
        ' without running past the end.
        Dim sURLs(iLineCount) As String
        Dim sValues(iLineCount) As String
        ' The left and right link arrays are sized to match sURLs, so one trie position indexes
        ' all three arrays plus sValues.
        ReDim iTrieLeft(iLineCount)
        ReDim iTrieRight(iLineCount)
        FileOpen(1, sLongResultsFileName, OpenMode.Input)
        ' bWarningShown is local, so the warning can appear once per call, however many short
        ' lines the file has.
        Dim bWarningShown As Boolean = False, bNewEntry As Boolean
        Do Until EOF(1)
            sLine = LineInput(1)
            ' Field 0 is the key and field 2 is the value. Field 1, and any field after field 2,
            ' is not used.
            sSplit = Split(sLine, vbTab)
            ' bNewEntry is cleared before each lookup. Its value after the call is not read
            ' anywhere in this method.
            bNewEntry = False
            ' The lookup runs before the field count is checked, so a line with fewer than three
            ' fields still adds its URL. That URL keeps an empty value unless another line for it
            ' supplies one.
            iPosition = Trie.i_GetTriePositionForString(sSplit(0), sURLs, iTrieLeft, iTrieRight, iURLCount, bNewEntry)
            ' UBound of at least 2 means at least three tab-separated fields, that is, two or more
            ' tabs.
            If UBound(sSplit) >= 2 Then
                ' The first value for a URL is stored as is, and later ones are appended after
                ' "/". For example, lines "a.com\tx\t3" and "a.com\ty\t5" leave sValues at "3/5".
                If sValues(iPosition) = "" Then
                    sValues(iPosition) = sSplit(2)
                Else
                    sValues(iPosition) = sValues(iPosition) & "/" & sSplit(2)
                End If
            Else
                ' The message shows the first short line found, with the input file name as the
                ' box title. It is modal, so reading stops until the user closes it.
                If Not bWarningShown Then
                    MsgBox("[CompareURLsInLongResultsFile]Warning! not 2 tabs in line (expected in long results files):" & vbCrLf & sLine, MsgBoxStyle.OkOnly, sLongResultsFileName)
                    bWarningShown = True
                End If
            End If
        Loop
        FileClose(1)
        ' OpenMode.Output creates the file or empties an existing one before writing.
        FileOpen(2, sOneUniqueURLPerLineFileName, OpenMode.Output)
        ' Starts at 1 because the output loop treats slot 0 as unused and reads stored entries
        ' from position 1 up to iURLCount.
        For i = 1 To iURLCount
            ' The third column is the length of the joined text, not the number of values. For the
            ' "3/5" example the line is "a.com", tab, "3/5", tab, "3". A URL with no values gets
            ' an empty second column and "0" in the third.
            PrintLine(2, sURLs(i) & vbTab & sValues(i) & vbTab & Format(Len(sValues(i))))
        Next
        FileClose(2)
        ' Equals the number of lines just written.
        Return iURLCount
    End Function

    ''' <summary>
    ''' Gives the label for an ADM code. Any value outside 0 to 4, including ADM_DIRECTORY_NO and
    ''' negative numbers, returns "none".
    ''' </summary>
    Public Function s_ADMName(ByVal iADM As Integer) As String
        Select Case iADM
            Case ADM_URL
                Return "URL"
            Case ADM_DOMAIN
                Return "domain"
            Case ADM_SITE
                Return "site"
            Case ADM_STLD
                Return "STLD"
            Case ADM_TLD
                Return "TLD"
            Case Else
                Return "none"
        End Select
    End Function

    ''' <summary>
    ''' Writes the markets string as a single line to a file next to the query file. The file name
    ''' is the query file name with its extension removed by s_ChopFileNameExtension, followed by
    ''' ".markets.txt". For example, if that helper returns "queries", the file is
    ''' "queries.markets.txt".
    ''' </summary>
    Public Sub MakeSearchMarketsFile(ByRef sQueryFilename As String, ByVal sSearchMarkets As String)
        ' An empty markets string writes nothing. Any markets file already on disk from an earlier
        ' run is left unchanged.
        If sSearchMarkets = "" Then Exit Sub
        Dim sMarketsFileName As String = s_ChopFileNameExtension(sQueryFilename) & ".markets.txt"
        ' Creating a StreamWriter from a path replaces any existing file with that name. It writes
        ' UTF-8 by default.
        Dim marketsWriter As New IO.StreamWriter(sMarketsFileName)
        marketsWriter.WriteLine(sSearchMarkets)
        marketsWriter.Close()
        ' Lets the Windows Forms message loop handle pending events, such as repaints, before
        ' control returns to the caller.
        Application.DoEvents()
    End Sub

End Module
