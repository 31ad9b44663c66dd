# Aiuto dei test per un programma avviato a parte sullo schermo X, senza window manager:
#   finestra.py no              clic su "No" della finestra di messaggio (Sì/No) che compare
#   finestra.py si              clic su "Sì" della stessa finestra
#   finestra.py scrivi TITOLO TESTO
#                               scrive TESTO e Invio nella finestra il cui titolo inizia con TITOLO
#   finestra.py chiudi TITOLO   chiude la finestra visibile il cui titolo inizia con TITOLO, con
#                               il messaggio WM_DELETE_WINDOW, come il bottone di chiusura
# Ognuno attende la finestra fino a 30 secondi; esce con 1 se non compare.
import sys, time
from Xlib import X, XK, display, protocol
from Xlib.ext import xtest

d = display.Display()

def tasto(c):
    # Un tasto come dalla tastiera, con il maiuscolo dove serve
    codice = d.keysym_to_keycode(XK.string_to_keysym({' ': 'space', '.': 'period', '\n': 'Return'}.get(c, c)))
    maiuscolo = d.keysym_to_keycode(XK.XK_Shift_L)
    if c.isupper():
        xtest.fake_input(d, X.KeyPress, maiuscolo)
    xtest.fake_input(d, X.KeyPress, codice)
    xtest.fake_input(d, X.KeyRelease, codice)
    if c.isupper():
        xtest.fake_input(d, X.KeyRelease, maiuscolo)

def visibili():
    for w in d.screen().root.query_tree().children:
        if w.get_attributes().map_state == X.IsViewable:
            yield w

for _ in range(60):
    for w in visibili():
        g = w.get_geometry()
        if sys.argv[1] in ('no', 'si') and g.height < 100 and g.width > 200:
            # Sì e No stanno in basso, Sì a sinistra del centro e No a destra
            d.screen().root.warp_pointer(g.x + g.width // 2 + (47 if sys.argv[1] == 'no' else -47), g.y + g.height - 23)
            xtest.fake_input(d, X.ButtonPress, 1)
            xtest.fake_input(d, X.ButtonRelease, 1)
            d.sync()
            sys.exit(0)
        nome = w.get_wm_name()
        if sys.argv[1] == 'scrivi' and isinstance(nome, str) and nome.startswith(sys.argv[2]):
            d.screen().root.warp_pointer(g.x + g.width // 2, g.y + g.height // 2)
            for c in sys.argv[3] + '\n':
                tasto(c)
            d.sync()
            sys.exit(0)
        if sys.argv[1] == 'chiudi' and isinstance(nome, str) and nome.startswith(sys.argv[2]):
            w.send_event(protocol.event.ClientMessage(
                window=w, client_type=d.intern_atom('WM_PROTOCOLS'),
                data=(32, [d.intern_atom('WM_DELETE_WINDOW'), X.CurrentTime, 0, 0, 0])))
            d.sync()
            sys.exit(0)
    time.sleep(0.5)
sys.exit(1)
