<script type="text/javascript">
function PELNEREL_InsertAtCursor(textboxId, listId) {
	var t = document.getElementById(textboxId), l = document.getElementById(listId);
	if (!t || !l || l.selectedIndex < 0) return false;
	var v = l.options[l.selectedIndex].value;
	if (typeof t.selectionStart === 'number') {
		var s = t.selectionStart;
		t.value = t.value.substring(0, s) + v + t.value.substring(t.selectionEnd);
		t.selectionStart = t.selectionEnd = s + v.length;
	} else {
		t.value += v;
	}
	t.focus();
	return false;
}
</script>
