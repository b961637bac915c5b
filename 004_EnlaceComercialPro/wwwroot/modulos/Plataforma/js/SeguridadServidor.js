// Server security page: the markup is static (its "Actualizar" button is a plain link), so the page needs no script behaviour.
