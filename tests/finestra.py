# Aiuto dei test per un programma avviato a parte sullo schermo X, senza window manager:
#   finestra.py no              clic su "No" della finestra di messaggio (Sì/No) che compare
#   finestra.py chiudi TITOLO   chiude la finestra visibile il cui titolo inizia con TITOLO, con
#                               il messaggio WM_DELETE_WINDOW, come il bottone di chiusura
# Ognuno attende la finestra fino a 30 secondi; esce con 1 se non compare.
import sys, time
from Xlib import X, display, protocol
from Xlib.ext import xtest

d = display.Display()

def finestre(w):
    yield w
    for f in w.query_tree().children:
        yield from finestre(f)

def visibili():
    for w in d.screen().root.query_tree().children:
        if w.get_attributes().map_state == X.IsViewable:
            yield w

for _ in range(60):
    for w in visibili():
        g = w.get_geometry()
        if sys.argv[1] == 'no' and g.height < 100 and g.width > 200:
            # Sì e No stanno in basso, No a destra del centro
            d.screen().root.warp_pointer(g.x + g.width // 2 + 47, g.y + g.height - 23)
            xtest.fake_input(d, X.ButtonPress, 1)
            xtest.fake_input(d, X.ButtonRelease, 1)
            d.sync()
            sys.exit(0)
        nome = w.get_wm_name()
        if sys.argv[1] == 'chiudi' and isinstance(nome, str) and nome.startswith(sys.argv[2]):
            w.send_event(protocol.event.ClientMessage(
                window=w, client_type=d.intern_atom('WM_PROTOCOLS'),
                data=(32, [d.intern_atom('WM_DELETE_WINDOW'), X.CurrentTime, 0, 0, 0])))
            d.sync()
            sys.exit(0)
    time.sleep(0.5)
sys.exit(1)
