// Client script of the sample collection page.

// Shows a message of a kind (Info, Warning, Error) in #divMessage.
function ShowError(kind, text) {
    $('#divMessage').attr('class', 'divNormalMessage ' + kind).attr('data-kind', kind).text(text).show();
}

// Marks each bill row's duration on its generate box, for GenerateSample.
function loadEachDuration() {
    $('#RptBillDetails tr[data-duration]').each(function () {
        $(this).find('.chkselall').attr('data-duration', $(this).attr('data-duration'));
    });
}
