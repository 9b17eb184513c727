Option Explicit On 

Imports System.Runtime.InteropServices

Imports WeldeVik.Controls

Partial Public Class EspressoForm
    Inherits Form

#Region " Variabile "

    'these are the constants which require the messages that we have to listen to


#End Region

#Region " Functii & Proceduri Form & Controale "

    ''' <summary>
    ''' Re-applies the stored proportions in a fixed order: efm, then efo against what efn leaves,
    ''' then efn against what efo leaves, then efo again if either changed. Each limit reads the
    ''' other pane's current eig, so reordering these steps changes the result.
    ''' </summary>
    Friend Sub RefreshPaneLayout()
        ' Nothing is resized while minimized; the first call after restoring does the work.
        If Host.WindowStateGetter.crk.Invoke(Me) = FormWindowState.Minimized Then Return
        If SeparatorSettings Is Nothing Then Return
        ' Same gate as SavePaneSizes: proportions are read only while eif gives 5 for the table.
        If Host.ApiHandleSet.eif.Invoke(SeparatorSettings) <> 5 Then Return
        If _isLoading Then Return

        Dim frontVisible As Boolean
        Dim backVisible As Boolean
        Dim newSize As Integer
        Dim changed As Boolean

        ' Captured before byb forces both sides to True below; the Finally gives these values
        ' back.
        backVisible = Host.ProcessHandleSet.bjf.Invoke(Host.CardLocator.beg.Invoke(Me))
        frontVisible = Host.ProcessHandleSet.bjf.Invoke(Host.CardLocator.bef.Invoke(Me))
        Try
            Host.ComponentServices.apz.Invoke(Me)
            Host.WindowHandleSet.byd.Invoke(Me, True)
            IsDropHintShown = True
            newSize = Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efm.Invoke(Me))
            newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efm.Invoke(Me)))
            newSize = Host.pt.com.Invoke(newSize, Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bff.Invoke(Me)) - Host.ApiHandleSet.eii.Invoke(Host.ViewModelAccessor.efm.Invoke(Me)) - Host.ApiHandleSet.ehq.Invoke(Host.ViewModelAccessor.efm.Invoke(Me)))
            ' dym is called only when the value differs, so an unchanged layout triggers no
            ' resize.
            If Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efm.Invoke(Me)) <> newSize Then Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efm.Invoke(Me), newSize)

            Host.ComponentServices.apz.Invoke(Host.ViewModelAccessor.efn.Invoke(Me))
            Host.ComponentServices.apz.Invoke(Host.ViewModelAccessor.efo.Invoke(Me))

            Host.WindowHandleSet.byb.Invoke(Host.CardLocator.bef.Invoke(Me), True)

            ' efo is stored as an absolute size, so it is read back with dmr rather than
            ' multiplied by a container size.
            newSize = Host.EnumConverter.dmr.Invoke(Host.DictionaryAccessor.cxb.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efo.Invoke(Me))))
            newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)))
            newSize = Host.pt.com.Invoke(newSize, Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me)) - Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) - Host.ApiHandleSet.eii.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)))
            If Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)) <> newSize Then
                Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efo.Invoke(Me), newSize)
                changed = True
                ' If po.clj of efo's eig minus newSize still exceeds 10 after dym, ede gets the
                ' remainder through dxv and dym is repeated. Example: bfk ehj 900, edf 100, efn
                ' 200, efo 150 and newSize 300 give ede 900 - 100 - 200 - 150 - 300 = 150.
                If Host.po.clj.Invoke(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)) - newSize) > 10 Then
                    Host.GridRowRemover.dxv.Invoke(Host.aej.ede.Invoke(Me), Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.aej.edf.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)) - newSize)
                    Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efo.Invoke(Me), newSize)
                End If
            End If

            ' efn is stored as a fraction of bfk's ehj. Example: if pl.clg of the stored value
            ' gives 0.4 and ehj is 500, the product is 200 before dgh and the pt limits apply.
            newSize = CInt(Host.MathFunctions.dgh.Invoke(CSng(Host.pl.clg.Invoke(Host.DictionaryAccessor.cxb.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)))) * Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me)))))
            newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)))
            newSize = Host.pt.com.Invoke(newSize, Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me)) - Host.ApiHandleSet.eii.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) - Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)))
            If Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) <> newSize Then
                Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efn.Invoke(Me), newSize)
                changed = True
                ' Same retry as for efo, but with 25 as the limit, and edf gets newSize instead of
                ' ede getting a remainder.
                If Host.po.clj.Invoke(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) - newSize) > 25 Then
                    Host.GridRowRemover.dxv.Invoke(Host.aej.edf.Invoke(Me), newSize)
                    Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efn.Invoke(Me), newSize)
                End If
            End If

            ' A change to either pane alters the room left for the other, so efo is sized again.
            ' This time only efo's own eii is subtracted from bfk's ehj.
            If changed Then
                newSize = Host.EnumConverter.dmr.Invoke(Host.DictionaryAccessor.cxb.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efo.Invoke(Me))))
                newSize = Host.pt.col.Invoke(newSize, Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)))
                newSize = Host.pt.com.Invoke(newSize, Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me)) - Host.ApiHandleSet.eii.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)))
                If Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)) <> newSize Then
                    Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efo.Invoke(Me), newSize)
                    If Host.po.clj.Invoke(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)) - newSize) > 10 Then
                        Host.GridRowRemover.dxv.Invoke(Host.aej.ede.Invoke(Me), Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.aej.edf.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)) - newSize)
                        Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efo.Invoke(Me), newSize)
                    End If
                End If

                Host.ComponentServices.aqy.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me))
            End If

            ' In design mode the back panes keep the sizes OnFormLoad gave them.
            If IsDesignMode = False Then
                Host.ComponentServices.apz.Invoke(Host.ViewModelAccessor.efq.Invoke(Me))
                Host.ComponentServices.apz.Invoke(Host.ContextAccessor.erc.Invoke(Me))
                Host.ComponentServices.apz.Invoke(Host.ViewModelAccessor.efp.Invoke(Me))
                Host.ComponentServices.apz.Invoke(Host.ContextAccessor.erb.Invoke(Me))

                Host.WindowHandleSet.byb.Invoke(Host.CardLocator.beg.Invoke(Me), True)

                ' efq is a fraction of bfg's ehq, and efp is a fraction of what efq leaves.
                ' Example: ehq 800 and 0.25 for efq give 200; 0.5 for efp of the remaining 600
                ' gives 300. efq must be set first because efp's base reads efq's eig.
                newSize = Host.pt.col.Invoke(CInt(Host.MathFunctions.dgh.Invoke(CSng(Host.pl.clg.Invoke(Host.DictionaryAccessor.cxb.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efq.Invoke(Me)))) * Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bfg.Invoke(Me))))), Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efq.Invoke(Me)))
                If Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efq.Invoke(Me)) <> newSize Then Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efq.Invoke(Me), newSize)

                newSize = Host.pt.col.Invoke(CInt(Host.MathFunctions.dgh.Invoke(CSng(Host.pl.clg.Invoke(Host.DictionaryAccessor.cxb.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efp.Invoke(Me)))) * (Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bfg.Invoke(Me)) - Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efq.Invoke(Me)))))), Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efp.Invoke(Me)))
                If Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efp.Invoke(Me)) <> newSize Then Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efp.Invoke(Me), newSize)

            End If
        Catch ex As Exception
        Finally
            ' Runs whether or not sizing threw. efn, efo and, outside design mode, efq, erc, efp
            ' and erb, all passed to apz in the Try, are passed to arr here. IsDropHintShown drops
            ' back to False so SavePaneSizes works again. An error here goes to
            ' Routines.ShowError.
            Try
                Host.ComponentServices.arr.Invoke(Host.ViewModelAccessor.efo.Invoke(Me))
                Host.ComponentServices.arr.Invoke(Host.ViewModelAccessor.efn.Invoke(Me))
                Host.WindowHandleSet.byb.Invoke(Host.CardLocator.bef.Invoke(Me), frontVisible)
                If IsDesignMode = False Then
                    Host.ComponentServices.arr.Invoke(Host.ViewModelAccessor.efq.Invoke(Me))
                    Host.ComponentServices.arr.Invoke(Host.ContextAccessor.erc.Invoke(Me))
                    Host.ComponentServices.arr.Invoke(Host.ViewModelAccessor.efp.Invoke(Me))
                    Host.ComponentServices.ars.Invoke(Me)
                    Host.ComponentServices.arr.Invoke(Host.ContextAccessor.erb.Invoke(Me))
                    Host.WindowHandleSet.byb.Invoke(Host.CardLocator.beg.Invoke(Me), backVisible)
                End If
                Host.WindowHandleSet.bwk.Invoke(Me, True)
                Host.WindowHandleSet.byd.Invoke(Me, False)
                IsDropHintShown = False
            Catch ex As Exception
                Routines.ShowError(ex, True, True, True)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Stores sizes under the same bne keys RefreshPaneLayout reads. Nothing is saved while
    ''' IsDropHintShown is set, in design mode, while loading, or unless eif gives 5, so sizes set
    ''' by code here are never recorded.
    ''' </summary>
    Private Sub SavePaneSizes()
        If Not IsDropHintShown AndAlso Not IsDesignMode AndAlso SeparatorSettings IsNot Nothing AndAlso Host.ApiHandleSet.eif.Invoke(SeparatorSettings) = 5 AndAlso Not _isLoading Then
            ' These divisions are Double, so a zero container stores Infinity or NaN instead of
            ' throwing, and RefreshPaneLayout reads that back.
            Host.DictionaryWriter.dtc.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efm.Invoke(Me)), CDbl(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efm.Invoke(Me))) / CDbl(Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bff.Invoke(Me))))
            Host.DictionaryWriter.dtc.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efn.Invoke(Me)), CDbl(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efn.Invoke(Me))) / CDbl(Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfk.Invoke(Me))))
            Host.DictionaryWriter.dtc.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)), Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efo.Invoke(Me)))
            If Not IsDesignMode Then
                Host.DictionaryWriter.dtc.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efq.Invoke(Me)), CDbl(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efq.Invoke(Me))) / CDbl(Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bfg.Invoke(Me))))
                ' efp is stored against bfg's ehq minus efq's eig, the same base RefreshPaneLayout
                ' rebuilds it from.
                Host.DictionaryWriter.dtc.Invoke(SeparatorSettings, Host.ModuleHandleSet.bne.Invoke(Host.ViewModelAccessor.efp.Invoke(Me)), CDbl(Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efp.Invoke(Me))) / CDbl(Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bfg.Invoke(Me)) - Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efq.Invoke(Me))))
            End If
        End If

        ' Called whether or not anything was saved.
        Host.ComponentServices.ars.Invoke(Me)

    End Sub

    ''' <summary>
    ''' Toggles design mode on each call. Entering hides ceb, ctn, cea, doe, dof and dog and gives
    ''' efq the whole ehq of emk; leaving puts back what entering recorded. IsDropHintShown stays
    ''' True in between so SavePaneSizes ignores the sizes set here.
    ''' </summary>
    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs)
        SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

        ' 0 means not captured yet, so a real value of 0 is read again on every call.
        If _savedX = 0 Then _savedX = Host.ApiHandleSet.eih.Invoke(Host.ViewModelAccessor.efp.Invoke(Me))
        If _pageIndex = 0 Then _pageIndex = Host.ApiHandleSet.eii.Invoke(Host.ViewModelAccessor.efp.Invoke(Me))

        Try

            Host.ComponentServices.apz.Invoke(Me)

            IsDropHintShown = True

            If IsDesignMode = False Then

                Host.WindowHandleSet.byb.Invoke(Host.CardLocator.beg.Invoke(Me), True)

                ' efp's and efq's current eig go to dqt here; the Else branch sets their eig from
                ' ber through dmr.
                Host.GridColumnsSetter.dqt.Invoke(Host.ViewModelAccessor.efp.Invoke(Me), Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efp.Invoke(Me)))
                Host.GridColumnsSetter.dqt.Invoke(Host.ViewModelAccessor.efq.Invoke(Me), Host.ApiHandleSet.eig.Invoke(Host.ViewModelAccessor.efq.Invoke(Me)))

                Host.GridRowRemover.dyg.Invoke(Host.ViewModelAccessor.efp.Invoke(Me), 0)
                Host.GridRowRemover.dyf.Invoke(Host.ViewModelAccessor.efq.Invoke(Me), 0)
                Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efp.Invoke(Me), 0)
                Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efq.Invoke(Me), Host.ApiHandleSet.ehq.Invoke(Host.TabControlProvider.emk.Invoke(Me)))

                Host.ItemHandleSet.enm.Invoke(Host.ValueHandleSet.ced.Invoke(Me), Host.NativeIntFactory.bch.Invoke(713))

                IsDesignMode = True

                Host.WindowHandleSet.bws.Invoke(Host.ValueHandleSet.ceb.Invoke(Me), False)
                Host.WindowHandleSet.bws.Invoke(Host.GroupBoxProvider.ctn.Invoke(Me), False)
                ' cea's bji goes to dqt before bws gets False for it. Leaving design mode, bws
                ' gets eqr of ber instead, and doe, dof and dog follow cea's bji.
                Host.GridColumnsSetter.dqt.Invoke(Host.ValueHandleSet.cea.Invoke(Me), Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.cea.Invoke(Me)))
                Host.WindowHandleSet.bws.Invoke(Host.ValueHandleSet.cea.Invoke(Me), False)

                Host.WindowHandleSet.bxt.Invoke(Host.ControlRegistry.doe.Invoke(Me), False)
                Host.WindowHandleSet.bxt.Invoke(Host.ControlRegistry.dof.Invoke(Me), False)
                Host.WindowHandleSet.bxt.Invoke(Host.ControlRegistry.dog.Invoke(Me), False)

            Else

                ' efq and efp get their eig back before dyg and dyf receive _savedX and
                ' _pageIndex.
                Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efq.Invoke(Me), Host.EnumConverter.dmr.Invoke(Host.EnumeratorCurrent.ber.Invoke(Host.ViewModelAccessor.efq.Invoke(Me))))
                Host.GridRowRemover.dym.Invoke(Host.ViewModelAccessor.efp.Invoke(Me), Host.EnumConverter.dmr.Invoke(Host.EnumeratorCurrent.ber.Invoke(Host.ViewModelAccessor.efp.Invoke(Me))))

                Host.GridRowRemover.dyg.Invoke(Host.ViewModelAccessor.efp.Invoke(Me), _savedX)
                Host.GridRowRemover.dyf.Invoke(Host.ViewModelAccessor.efq.Invoke(Me), _pageIndex)

                Host.ItemHandleSet.enm.Invoke(Host.ValueHandleSet.ced.Invoke(Me), Host.NativeIntFactory.bch.Invoke(339))

                IsDesignMode = False

                Host.WindowHandleSet.bws.Invoke(Host.ValueHandleSet.ceb.Invoke(Me), True)
                Host.WindowHandleSet.bws.Invoke(Host.GroupBoxProvider.ctn.Invoke(Me), True)
                Host.WindowHandleSet.bws.Invoke(Host.ValueHandleSet.cea.Invoke(Me), Host.DateChecks.eqr.Invoke(Host.EnumeratorCurrent.ber.Invoke(Host.ValueHandleSet.cea.Invoke(Me))))
                Host.WindowHandleSet.bxt.Invoke(Host.ControlRegistry.doe.Invoke(Me), Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.cea.Invoke(Me)))
                Host.WindowHandleSet.bxt.Invoke(Host.ControlRegistry.dof.Invoke(Me), Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.cea.Invoke(Me)))
                Host.WindowHandleSet.bxt.Invoke(Host.ControlRegistry.dog.Invoke(Me), Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.cea.Invoke(Me)))

                Host.WindowHandleSet.byb.Invoke(Host.CardLocator.beg.Invoke(Me), False)

            End If

        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        Finally

            ' Reset in Finally, so a failed toggle does not leave SavePaneSizes blocked.
            IsDropHintShown = False
            Host.WindowHandleSet.bwk.Invoke(Me, True)
        End Try

    End Sub

    ''' <summary>
    ''' Positions ctk and ctl only while emk's eia is 1. IsBackgroundDragging is set to True here
    ''' and left that way.
    ''' </summary>
    Private Sub ArrangePanels()
        Try
            IsBackgroundDragging = True

            If Host.ApiHandleSet.eia.Invoke(Host.TabControlProvider.emk.Invoke(Me)) = 1 Then

                ' Map view with too little height splits bfj's ehj between both boxes, keeping 50
                ' back. Example: ehj 350 and AcquireCount 200: 350 < 450, so dxv gets (350 - 50) \
                ' 2 = 150 for each box, dxq gets 10 for ctk and 350 - 150 - 10 = 190 for ctl. \
                ' truncates, so an odd remainder loses one pixel.
                If Host.ph.clb.Invoke(Host.CardLocator.bef.Invoke(Me)) = ViewMode.ViewModeMap AndAlso Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfj.Invoke(Me)) < AcquireCount + AcquireCount + 50 Then
                    Host.GridRowRemover.dxv.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me), (Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfj.Invoke(Me)) - 50) \ 2)
                    Host.GridRowRemover.dxq.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me), 10)

                    Host.GridRowRemover.dxv.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me), (Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfj.Invoke(Me)) - 50) \ 2)
                    Host.GridRowRemover.dxq.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me), Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfj.Invoke(Me)) - Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me)) - 10)

                ElseIf Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me)) < AcquireCount OrElse Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me)) < AcquireCount Then
                    ' Otherwise both boxes get AcquireCount through dxv whenever either one's ehj
                    ' is below it.
                    Host.GridRowRemover.dxv.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me), AcquireCount)
                    Host.GridRowRemover.dxv.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me), AcquireCount)

                End If

                ' Portrait map view ends ctl level with dmt and places ctk 25 above ctl. Every
                ' other case ends ctk level with dms and ctl level with dmt.
                If Host.LayoutModeProvider.ckx.Invoke(Host.CardLocator.bef.Invoke(Me)) = CardLayout.CardLayoutPortrait AndAlso Host.ph.clb.Invoke(Host.CardLocator.bef.Invoke(Me)) = ViewMode.ViewModeMap Then
                    Host.GridRowRemover.dxq.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me), Host.ApiHandleSet.ehr.Invoke(Host.yp.dmt.Invoke(Host.CardLocator.bef.Invoke(Me))) + Host.ApiHandleSet.ehj.Invoke(Host.yp.dmt.Invoke(Host.CardLocator.bef.Invoke(Me))) - Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me)))
                    Host.GridRowRemover.dxq.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me), Host.ApiHandleSet.ehr.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me)) - 25 - Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me)))
                Else
                    Host.GridRowRemover.dxq.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me), Host.ApiHandleSet.ehr.Invoke(Host.yp.dms.Invoke(Host.CardLocator.bef.Invoke(Me))) + Host.ApiHandleSet.ehj.Invoke(Host.yp.dms.Invoke(Host.CardLocator.bef.Invoke(Me))) - Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me)))
                    Host.GridRowRemover.dxq.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me), Host.ApiHandleSet.ehr.Invoke(Host.yp.dmt.Invoke(Host.CardLocator.bef.Invoke(Me))) + Host.ApiHandleSet.ehj.Invoke(Host.yp.dmt.Invoke(Host.CardLocator.bef.Invoke(Me))) - Host.ApiHandleSet.ehj.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me)))
                End If

                ' AndAlso short-circuits, so ehk is never called on a Nothing bnb.
                Host.GroupBoxProvider.ctk.Invoke(Me).Visible = Host.ProcessHandleSet.bjb.Invoke(Host.CardLocator.bef.Invoke(Me)) AndAlso (Host.ph.clb.Invoke(Host.CardLocator.bef.Invoke(Me)) = ViewMode.ViewModeCardModify OrElse _
                           Host.ph.clb.Invoke(Host.CardLocator.bef.Invoke(Me)) = ViewMode.ViewModeMap) AndAlso (Host.ModuleHandleSet.bnb.Invoke(Host.CardLocator.bef.Invoke(Me)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.ModuleHandleSet.bnb.Invoke(Host.CardLocator.bef.Invoke(Me))) > 0)
                Host.GroupBoxProvider.ctl.Invoke(Me).Visible = Host.ProcessHandleSet.bjb.Invoke(Host.CardLocator.bef.Invoke(Me)) AndAlso (Host.ph.clb.Invoke(Host.CardLocator.bef.Invoke(Me)) = ViewMode.ViewModeCardExpress OrElse _
                           Host.ph.clb.Invoke(Host.CardLocator.bef.Invoke(Me)) = ViewMode.ViewModeMap) AndAlso (Host.ModuleHandleSet.bnb.Invoke(Host.CardLocator.bef.Invoke(Me)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.ModuleHandleSet.bnb.Invoke(Host.CardLocator.bef.Invoke(Me))) > 0)


                Host.ComponentServices.aqy.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me))
                Host.ComponentServices.aqy.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me))
            End If

        Catch ex As Exception
            Routines.ShowError(ex, True, False, True)
        End Try

    End Sub

    Private Sub DrawRotatedTitles()
        If Host.ProcessHandleSet.bjb.Invoke(Host.GroupBoxProvider.ctk.Invoke(Me)) Then

            Dim title As String = Host.NativeIntFactory.bch.Invoke(714)
            Dim textSize As SizeF
            Dim textFont As Font
            Dim titleGraphics As Graphics = Host.GraphicsGetter.cpp.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me))
            textFont = New Font(Host.rf.cqo.Invoke(Me), FontStyle.Bold)
            textSize = Host.TextMeasurer.cpl.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            ' The bold font shrinks one point at a time until the measured vertical height fits.
            ' Font rejects a size of zero or less, so a target too short for any size ends in an
            ' exception.
            While Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me)) < textSize.Height
                textFont = New Font(Host.FontFactory.cpd.Invoke(textFont), Host.FontSizeGetter.cqc.Invoke(textFont) - 1.0F, FontStyle.Bold)
                textSize = Host.TextMeasurer.cpl.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            End While
            ' (ehq - width) / 2 and (ehj - height) / 2 are Single, so the offset can be
            ' fractional, and negative when the text is wider than the target.
            Host.TextDrawer.cop.Invoke(titleGraphics, title, textFont, Host.LayoutAccessor.cot.Invoke(), (Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me)) - textSize.Width) / 2.0F, (Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me)) - textSize.Height) / 2.0F, New StringFormat(StringFormatFlags.DirectionVertical))
            Host.ComponentServices.art.Invoke(titleGraphics)
            titleGraphics = Nothing
        End If

        If Host.ProcessHandleSet.bjb.Invoke(Host.GroupBoxProvider.ctl.Invoke(Me)) Then

            Dim title As String = Host.NativeIntFactory.bch.Invoke(714)
            Dim textSize As SizeF
            Dim textFont As Font
            Dim titleGraphics As Graphics = Host.GraphicsGetter.cpp.Invoke(Host.ClientAreaGetter.bfr.Invoke(Me))
            textFont = New Font(Host.rf.cqo.Invoke(Me), FontStyle.Bold)
            textSize = Host.TextMeasurer.cpl.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            While Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me)) < textSize.Height
                textFont = New Font(Host.FontFactory.cpd.Invoke(textFont), Host.FontSizeGetter.cqc.Invoke(textFont) - 1.0F, FontStyle.Bold)
                textSize = Host.TextMeasurer.cpl.Invoke(titleGraphics, title, textFont, New PointF(0, 0), New StringFormat(StringFormatFlags.DirectionVertical))
            End While
            Host.TextDrawer.cop.Invoke(titleGraphics, title, textFont, Host.LayoutAccessor.cot.Invoke(), (Host.ApiHandleSet.ehq.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me)) - textSize.Width) / 2.0F, (Host.ApiHandleSet.ehj.Invoke(Host.ClientAreaGetter.bfq.Invoke(Me)) - textSize.Height) / 2.0F, New StringFormat(StringFormatFlags.DirectionVertical))
            Host.ComponentServices.art.Invoke(titleGraphics)
            titleGraphics = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Acts only when a flag changes, although it runs on every idle. With no flag set and neither
    ''' loading nor splash shown, it calls byb with True for the current side and sets IsBackSide,
    ''' which WndProc waits for. A pending IsFrontSide is consumed here with a single arf.
    ''' </summary>
    Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsBackSide AndAlso Not IsFrontSide AndAlso Not _isLoading AndAlso Not IsSplashShown Then

            ' 1 maps to bef and 2 to beg, the same mapping WndProc uses to undo this.
            Select Case Host.ApiHandleSet.eia.Invoke(Host.TabControlProvider.emk.Invoke(Me))
                Case 1
                    Host.WindowHandleSet.byb.Invoke(Host.CardLocator.bef.Invoke(Me), True)
                Case 2
                    Host.WindowHandleSet.byb.Invoke(Host.CardLocator.beg.Invoke(Me), True)
            End Select

            IsBackSide = True

        ElseIf IsFrontSide Then
            IsFrontSide = False
            Host.ComponentServices.arf.Invoke(Me)
        End If

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim intWParam As UInteger = Host.ox.ckn.Invoke(m.WParam)

        If m.Msg = WM_EXITSIZEMOVE And IsBackSide Then
            'use exitsizemove only if resize event was triggered
            Host.ErrorReporter.axw.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(715), m.ToString()))

            IsBackSide = False

            Select Case Host.ApiHandleSet.eia.Invoke(Host.TabControlProvider.emk.Invoke(Me))
                Case 1
                    Host.WindowHandleSet.byb.Invoke(Host.CardLocator.bef.Invoke(Me), False)
                Case 2
                    Host.WindowHandleSet.byb.Invoke(Host.CardLocator.beg.Invoke(Me), False)
            End Select

            Host.ComponentServices.arf.Invoke(Me)

        ElseIf m.Msg = WM_SYSCOMMAND And intWParam = &HF020 Then
            ' Minimize, maximize and restore change the size without a modal size loop, so no
            ' WM_EXITSIZEMOVE follows; OnIdle does the follow-up instead.
            IsFrontSide = True

        ElseIf m.Msg = WM_SYSCOMMAND And intWParam = &HF030 Then
            IsFrontSide = True

        ElseIf m.Msg = WM_SYSCOMMAND And intWParam = &HF120 Then
            IsFrontSide = True

        ElseIf m.Msg = WM_NCLBUTTONDBLCLK Then
            ' A double click on the title bar maximizes or restores the window, the same size
            ' change as the commands above.
            IsFrontSide = True

        End If

        ' Every message still reaches the base class; the branches above only set flags and never
        ' consume a message.
        MyBase.WndProc(m)
    End Sub

#End Region

#Region " Functii & Proceduri Form "

    Private Sub Placeholder()
    End Sub

    ''' <summary>
    ''' Active only while emk's eia is 2. F, F3 and A pass True to bye; the other shortcuts do not.
    ''' </summary>
    Private Sub HandleShortcuts(ByVal sender As Object, ByVal e As KeyEventArgs)
        If Host.ApiHandleSet.eia.Invoke(Host.TabControlProvider.emk.Invoke(Me)) = 2 Then

            If Host.ou.ckh.Invoke(e) = Keys.F AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                Host.ProcessHandleSet.bjc.Invoke(Host.acq.dwi.Invoke(Me))

                Host.WindowHandleSet.bye.Invoke(e, True)

            ElseIf Host.ou.ckh.Invoke(e) = Keys.F3 Then
                Host.ProcessHandleSet.bjc.Invoke(Host.acq.dwi.Invoke(Me))

                If Host.ComparisonHelper.bel.Invoke(Host.ModuleHandleSet.bmp.Invoke(Host.acq.dwi.Invoke(Me)), Host.ModuleHandleSet.blz.Invoke(Host.EnumeratorCurrent.ber.Invoke(Host.acq.dwi.Invoke(Me))), False) <> 0 Then
                    Host.ComponentServices.aru.Invoke(Host.ValueHandleSet.cee.Invoke(Me))
                End If

                Host.WindowHandleSet.bye.Invoke(e, True)

            ElseIf Host.ou.ckh.Invoke(e) = Keys.A AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                Host.ComponentServices.arv.Invoke(Me)
                Host.WindowHandleSet.bye.Invoke(e, True)

            ElseIf Host.ou.ckh.Invoke(e) = Keys.P AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                If Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.cea.Invoke(Me)) Then Host.ComponentServices.arw.Invoke(Me)

            ElseIf Host.ou.ckh.Invoke(e) = Keys.N AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                ' Ctrl+N calls SetAcquireVisible as OnFormLoad does, even when ceb's bji is False
                ' and arx is skipped.
                SetAcquireVisible(False, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                If Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.ceb.Invoke(Me)) Then Host.ComponentServices.arx.Invoke(Me)

            ElseIf Host.ou.ckh.Invoke(e) = Keys.D AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                If Host.ProcessHandleSet.bji.Invoke(Host.ValueHandleSet.cef.Invoke(Me)) Then Host.ComponentServices.ary.Invoke(Me)

            ElseIf Host.ou.ckh.Invoke(e) = Keys.E AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                Host.ProcessHandleSet.bjc.Invoke(Host.ContextAccessor.erb.Invoke(Me))

            ElseIf Host.ou.ckh.Invoke(e) = Keys.T AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                Host.ProcessHandleSet.bjc.Invoke(Host.ContextAccessor.erb.Invoke(Me))
                Host.ComponentServices.arz.Invoke(Host.GridRowsAccessor2.crp.Invoke(Host.ContextAccessor.erb.Invoke(Me)))
                Host.GridRowInserter.dun.Invoke(Host.GridRowsAccessor2.crp.Invoke(Host.ContextAccessor.erb.Invoke(Me)), Host.GridRowLocator.cka.Invoke(Host.GridRowsAccessor.ckd.Invoke(Host.ContextAccessor.erb.Invoke(Me)), 0))

            ElseIf Host.ou.ckh.Invoke(e) = Keys.I AndAlso Host.ou.cki.Invoke(e) = Keys.Control Then
                Host.ComponentServices.asa.Invoke(Me)

            End If
        End If
    End Sub

#End Region

End Class
