// Client script of the sample collection page (SampleCollectionInterface.aspx).

// Shows a message of a kind (Info, Warning, Error) in #divMessage.
function ShowError(kind, text) {
    $('#divMessage').attr('class', 'divNormalMessage ' + kind).attr('data-kind', kind).text(text).show();
}

// Marks each bill row's duration in minutes on its generate box, for GenerateSample.
function loadEachDuration() {
    $('tr[data-duration]').each(function () {
        $(this).find('.chkselall').attr('data-duration', $(this).attr('data-duration'));
    });
}

// Generate: keeps the longest duration of the chosen tests for the expected delivery time and posts btSave.
function GenerateSample(button) {
    var durations = $('.chkselall:checked:enabled').map(function () { return Number($(this).attr('data-duration')) || 0; }).get();
    $('#hdndurations').val(durations.join(','));
    $('#hdnmaxduration').val(durations.length ? Math.max.apply(null, durations) : 0);
    button.disabled = true;
    $('#btSave').click();
}

// Mark All: ticks or clears the generate box of every test still without a sample number.
$(document).on('click', '#ChkMasterCheck', function () {
    $('.chkselall:enabled').prop('checked', this.checked);
});

// Ticks or clears every sample of the acceptance list.
function SelectAllSamples(checkbox) {
    $('#divAccept .chkAcc').prop('checked', checkbox.checked);
}

// Opens a print page in #SamplePreviewFrame; the sample print prints itself as it opens.
function PrintPreview(url) {
    $('#SamplePreviewFrame').attr('src', url).show();
}

// Dos Print: the bill's samples as plain text, printed once loaded.
function confirmPrint() {
    if (confirm('Print the samples as plain text?')) {
        $('#SamplePreviewFrame').one('load', function () { this.contentWindow.print(); });
        PrintPreview('ResultPrintPreview.aspx?Page=SampleDosPrint&PrintStat=Y&BillNo=' + $('#hidbmcslno').val());
    }
}

// Calls a page method of this page; done gets its answer.
function callPageMethod(name, data, done) {
    $.ajax({
        type: 'POST', url: 'SampleCollectionInterface.aspx/' + name, data: JSON.stringify(data),
        contentType: 'application/json; charset=utf-8', dataType: 'json',
        success: function (result) { done(result.d); },
        error: function () { ShowError('Error', 'The request failed'); }
    });
}

// Posts back the page's server buttons one after the other (each waits for the last to finish).
function postBackInTurn(ids) {
    var manager = Sys.WebForms.PageRequestManager.getInstance();
    var next = function () {
        manager.remove_endRequest(next);
        if (ids.length) {
            var id = ids.shift();
            manager.add_endRequest(next);
            __doPostBack($('#' + id).attr('name'), '');
        }
    };
    next();
}

function valueIn(row, name) {
    return $(row).find('[id*="_' + name + '"]').val();
}

function openDialog(selector, title, buttons) {
    $(selector).dialog('option', { title: title, modal: true, width: '70%', buttons: buttons }).dialog('open');
}

// Run by the page's script manager after each load and partial postback. The dialogs sit in a holder at the top of the form,
// ahead of the update panel, so that the page's own $('#divSample').dialog('close') after a refresh still finds the open one;
// then the ones left from before go and the panel's new elements become the dialogs.
function pageLoad() {
    if (!$('#dialogHolder').length) {
        $('<div id="dialogHolder"></div>').prependTo('#form1');
    }
    $('#dialogHolder .ui-dialog-content').dialog('destroy').remove();
    $('#UpdatePanel1 #divSample, #UpdatePanel1 #divAccept').dialog({ autoOpen: false, appendTo: '#dialogHolder' });
}

$(document).on('click', '.eventdelete', function () {
    openDialog('#divSample', 'Delete sample numbers', {
        'Delete': function () {
            var data = $('#divSample tr').has('.chkAll:checked').map(function () {
                return {
                    BillSlno: valueIn(this, 'hidbmc_slno'), MainPdCode: valueIn(this, 'hidMainpdcode'), SubPdCode: valueIn(this, 'hidsubpdcode'),
                    BillCnt: valueIn(this, 'hidbmccount'), SampleNo: valueIn(this, 'hidSmcSlno'), Remarks: valueIn(this, 'txtreason'),
                    PatientName: $('#Div_Patient_Name').text(), PatientID: $('#Div_Patient_No').text(), Sampledate: valueIn(this, 'hidSampleDate'),
                    SampleName: valueIn(this, 'hidSubName'), SampCollRequired: $('#hidSampCollRequired').val()
                };
            }).get();
            if (!data.length) {
                ShowError('Warning', 'Please select a sample');
                return;
            }
            callPageMethod('DeleteEntry', { Data: data }, function (answer) {
                if (answer === 'Success') {
                    ShowError('Info', 'Sample number deleted successfully');
                    postBackInTurn(['btnRefresh', 'btnDummyNew']);
                } else {
                    ShowError('Warning', 'Sample number not deleted');
                }
            });
        },
        'Cancel': function () { $(this).dialog('close'); }
    });
});

function acceptRows() {
    return $('#divAccept tr').has('.chkAcc:checked');
}

$(document).on('click', '.evetaccept', function () {
    var buttons = {};
    if (WorkListRequired === 'Y') {
        buttons['Work No'] = function () {
            var groups = acceptRows().map(function () { return { WorkGroupCode: valueIn(this, 'selWorkGroup') }; }).get();
            callPageMethod('GenerateWorkNo', { Data: groups }, function (numbers) {
                $.each(numbers || [], function (i, number) {
                    acceptRows().filter(function () { return valueIn(this, 'selWorkGroup') === number.Code; })
                        .find('[id*="_txtworkNo"]').val(number.LastNo).attr('data-lastno', number.LastInt);
                });
            });
        };
    }
    buttons['Accept'] = function () {
        var data = acceptRows().map(function () {
            var workNo = $(this).find('[id*="_txtworkNo"]');
            var row = {
                BmcSlno: valueIn(this, 'hidbmc_slno'), Bmccnt: valueIn(this, 'hidbmccount'), Pdcode: valueIn(this, 'hidMainpdcode'),
                Pdsubcode: valueIn(this, 'hidsubpdcode'), SmcSlno: valueIn(this, 'hidSmcSlno'), WorkGroupCode: valueIn(this, 'selWorkGroup') || '',
                WorkListNo: workNo.val(), UserName: $('#txtAuthUser').val() || '', Password: $('#txtAuthPassword').val() || ''
            };
            if (workNo.attr('data-lastno')) {
                row.LastNo = workNo.attr('data-lastno');
            }
            return row;
        }).get();
        if (!data.length) {
            ShowError('Warning', 'Please select a sample');
            return;
        }
        callPageMethod('UpdateAccept', { Data: data, Worklist: WorkListRequired }, function (answer) {
            if (answer === 'Success') {
                ShowError('Info', 'Sample accepted successfully');
                $('#divAccept').dialog('close');
                postBackInTurn(['btnDummyNew']);
            } else {
                ShowError('Warning', answer);
            }
        });
    };
    buttons['Cancel'] = function () { $(this).dialog('close'); };
    if (AuthReq === 'Y' && !$('#txtAuthUser').length) {
        $('#divAccept').append('<div style="clear: both;">User name <input type="text" id="txtAuthUser" /> Password <input type="password" id="txtAuthPassword" /></div>');
    }
    openDialog('#divAccept', 'Accept samples', buttons);
});

function showQueueNo(queueNo) {
    if (queueNo) {
        ShowError('Info', 'Barcode sent to the printer queue, queue no. ' + queueNo);
    } else {
        ShowError('Warning', 'No barcode printed');
    }
}

$(document).on('click', '.eventbarcode', function () {
    if (BarCodePopup === 'Y') {
        callPageMethod('BarCodePrintGroup', { SubData: $('#hidbmcslno').val() }, showQueueNo);
        return;
    }
    var table = $('<table style="width: 100%;"></table>');
    $('[id^="txtsampleNo_"]').each(function (i) {
        $('<tr></tr>').attr({ 'data-sample': this.value, 'data-type': $('#hdnSampleType_' + i).val() }).append(
            $('<td></td>').text(this.value), $('<td></td>').append($('<input type="text" style="width: 40px;" />').val($('#txtprintqty_' + i).val()))).appendTo(table);
    });
    $('<div></div>').append(table).dialog({
        title: 'Barcode copies', modal: true, width: '40%',
        close: function () { $(this).dialog('destroy').remove(); },
        buttons: {
            'Print': function () {
                var data = table.find('tr').map(function () {
                    return { BmcSlno: $('#hidbmcslno').val(), SampleNo: $(this).attr('data-sample'), PrintQty: $(this).find('input').val(), sampletype: $(this).attr('data-type') };
                }).get();
                $(this).dialog('close');
                callPageMethod('BarCodePrint', { SubData: data }, showQueueNo);
            },
            'Cancel': function () { $(this).dialog('close'); }
        }
    });
});
